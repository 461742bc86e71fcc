''' <summary>マウスとShiftキーによる拡大、回転と作画ボタンの説明</summary>
Public Class MouseShift

    ''' <summary>
    ''' This is the form's only handler: the button just closes this explanation window.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click   '閉じる
        Me.Close()
    End Sub

End Class
