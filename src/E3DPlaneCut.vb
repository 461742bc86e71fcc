''' <summary>
''' 面切断の設定：X、Y、Z のいずれか一定の切断面と残す側を選び、設定で切り取る側の要素
''' （KE1～KE2 の表示要素、重心で判定）の KdrawElem を0にする。作画は FEM3VRPos9 の再描画で行う。
''' </summary>
Public Class E3DPlaneCut

    ''' <summary>
    ''' Restores the previous axis (KE3DCut(2)) and kept side (KE3DCut(3)) as defaults. Only axis
    ''' values 2 and 3 and side value 2 change a button here, so any other stored value leaves the
    ''' buttons as the form starts them.
    ''' </summary>
    Private Sub E3DPlaneCut_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '前回の設定を既定値にする
        If KE3DCut(2) = 2 Then RadioButton2.Checked = True
        If KE3DCut(2) = 3 Then RadioButton3.Checked = True
        If KE3DCut(3) = 2 Then RadioButton5.Checked = True
        AxisDisp()
    End Sub

    ''' <summary>
    ''' Returns 1 (X) unless the Y or Z button is checked. The result indexes AxisMin and AxisMax
    ''' and is stored in KE3DCut(2).
    ''' </summary>
    Private Function AxisNo() As Integer
        AxisNo = 1
        If RadioButton2.Checked Then AxisNo = 2
        If RadioButton3.Checked Then AxisNo = 3
    End Function

    '選んだ軸の座標範囲を表示し、切断面の座標の既定値を範囲の中央にする
    Private Sub AxisDisp()
        Dim j As Integer = AxisNo()
        Label3.Text = "座標範囲 " + Str(AxisMin(j)) + " ～" + Str(AxisMax(j))
        ' The default cut coordinate is the midpoint of the range, e.g. a range of 0 to 120 gives
        ' 60. LTrim drops the leading space that Str puts before a non-negative number.
        TextBox1.Text = LTrim(Str(0.5 * (AxisMin(j) + AxisMax(j))))
    End Sub

    Private Sub RadioButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.Click, RadioButton2.Click, RadioButton3.Click
        AxisDisp()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click   '設定
        Dim ne, k, ip, j, ks As Integer
        Dim v, g As Single
        j = AxisNo()
        ks = IIf(RadioButton5.Checked, 2, 1)
        v = Val(TextBox1.Text)
        ' Only elements still drawn are tested, and they can only be switched off. Successive cuts
        ' therefore accumulate until KdrawElem is refilled (Elem3DPrep sets every element back to
        ' 1).
        For ne = KE1 To KE2
            If KdrawElem(ne) > 0 Then
                g = 0
                For k = 1 To 20
                    ip = NNelem(ne, k)
                    Select Case j
                        Case 1
                            ' The centroid is the plain mean of all 20 node coordinates of the
                            ' undeformed Xdata, Ydata and Zdata, not of any displaced shape.
                            g = g + Xdata(ip) / 20
                        Case 2
                            g = g + Ydata(ip) / 20
                        Case 3
                            g = g + Zdata(ip) / 20
                    End Select
                Next k
                '重心が切り取る側にある要素は描かない
                If ks = 1 And g > v Or ks = 2 And g < v Then KdrawElem(ne) = 0
            End If
        Next ne
        ' Records that a cut was made, along with its axis and kept side, so the next opening of
        ' this form starts from the same choices.
        KE3DCut(1) = 1
        KE3DCut(2) = j
        KE3DCut(3) = ks
        MsgBox("切断面を設定しました。作画画面の「再描画」を押してください。", MsgBoxStyle.OkOnly, "面切断設定")
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click   '中止
        Me.Close()
    End Sub

End Class
