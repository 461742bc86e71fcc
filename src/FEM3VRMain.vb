''' <summary>
''' 開始フォーム：入力データファイルの指定、振動応答計算の実行、解析結果の処理（KindPost 1～7）の選択
''' </summary>
Public Class FEM3VRMain

    Private Sub FEM3VRMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        OptFileIn()
        TmpFileIn()
        TextBox1.Text = Fm
        ComboBox1.SelectedIndex = KindSolver
    End Sub

    ''' <summary>
    ''' KfileOK is cleared first so that it is 1 only if the FileOk handler ran, meaning the user
    ''' accepted a file; after a cancel, TextBox1 keeps its old path.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        KfileOK = 0
        OpenFileDialog1.Filter = "すべてのファイル(*.*)|*.*|データファイル(*.dat)|*.dat"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.FileName = TextBox1.Text
        OpenFileDialog1.ShowDialog()
        If KfileOK > 0 Then TextBox1.Text = OpenFileDialog1.FileName
    End Sub

    ''' <summary>入力データと構造データを読み、振動計算の準備をして、解法の計算フォームを開く</summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim str1, fbase As String
        Fm = TextBox1.Text
        Try
            ' If either read fails, a message is shown and the handler returns before Fy or
            ' KindSolver is changed, although Fm already holds the new path.
            DfileInputU(Fm)
        Catch ex As Exception
            MsgBox("入力データファイルを読み込めません！" & Cr & Fm & Cr & ex.Message, vbOKOnly, "ファイルエラー")
            Exit Sub
        End Try
        ' Title from the input data file is saved and restored, so whatever Dfile2InputU puts in
        ' Title does not replace it. Fstruct is used only after DfileInputU has run.
        str1 = Title
        Try
            Dfile2InputU(Fstruct)
        Catch ex As Exception
            MsgBox("構造データファイルを読み込めません！" & Cr & Fstruct & Cr & ex.Message, vbOKOnly, "ファイルエラー")
            Exit Sub
        End Try
        Title = str1
        fbase = ""
        FileName(Fm, fbase)
        Fy = fbase & ".rep"
        KindSolver = ComboBox1.SelectedIndex
        VibDataPrep()
        Kfinish = 0
        ' Solver indices 0 and 1 open FEM3VRCal3; all higher ones open FEM3VRCal4. Show does not
        ' wait, so TmpFileOut runs right away, not after the calculation ends.
        If KindSolver < 2 Then
            Dim FEM3VRCal3Dlg As New FEM3VRCal3
            FEM3VRCal3Dlg.Show()
        Else
            Dim FEM3VRCal4Dlg As New FEM3VRCal4
            FEM3VRCal4Dlg.Show()
        End If
        TmpFileOut()
    End Sub

    ''' <summary>解析結果の処理：ボタンの番号から KindPost（1～7）を決めて FEM3VRPost を開く</summary>
    Private Sub PostButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click, Button4.Click, Button5.Click, Button6.Click, Button7.Click, Button8.Click, Button9.Click
        Dim fbase As String = ""
        ' The number comes from the button name: "Button5".Substring(6) is "5", and 5 − 2 gives
        ' KindPost 3, so Button3 to Button9 map to 1 to 7. Renaming a button breaks this.
        KindPost = CInt(CType(sender, Button).Name.Substring(6)) - 2
        ' Fy is recomputed only for a non-empty path that differs from Fm, so results can be
        ' viewed for another file without running the calculation.
        If TextBox1.Text <> "" And TextBox1.Text <> Fm Then
            Fm = TextBox1.Text
            FileName(Fm, fbase)
            Fy = fbase & ".rep"
        End If
        Dim FEM3VRPostDlg As New FEM3VRPost
        FEM3VRPostDlg.Show()
    End Sub

    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        KfileOK = 1
    End Sub

    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        Me.Close()
    End Sub
End Class
