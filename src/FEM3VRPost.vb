' A Windows form that takes an input data file name and a result (.rep) file name, loads the
' input, structure and result files, and then starts the post-processing task chosen by KindPost.
' Load sets the form's title from KindPost and fills in both names; Buttons 3 and 4 browse for
' them, and the FileOk handlers set KfileOK to mark a confirmed choice. Button1 checks and reads
' the files, sizes the shared work arrays, and then either opens a separate dialog or runs one of
' two tasks here. ResDataKeyDisp shows the maximum-value table; ResDataTreat derives rounding
' settings from the maxima and has ResFileMakeU rewrite the result file with rounded values.
Option Strict Off
Option Explicit On
Public Class FEM3VRPost

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' ResDataTreat sets Nout, the number of output blocks after the first, and ResFileMakeU reads
    ''' it. NPmax is the count of force rows in the maxima table, which ResFileMakeU needs to know
    ''' how many such rows to round.
    ''' </summary>
    Dim Nout, NPmax As Integer

    ''' <summary>
    ''' Also replaces Title with the result file's second line. The marker line and the table after
    ''' it (at most 18 lines; force rows only for nonzero maxima) up to the END line become CalcRes.
    ''' </summary>
    Private Sub ResDataKeyDisp()
        Dim str1 As String = ""
        Dim i As Integer
        Dim sr As New System.IO.StreamReader(Fy)
        ' The first line is skipped; the second line is the title.
        str1 = sr.ReadLine
        Title = sr.ReadLine
        CalcRes = Title
Loop1:
        str1 = sr.ReadLine
        If str1 <> "＜最大値データ＞" Then GoTo Loop1
        CalcRes = CalcRes & Cr & str1
        For i = 1 To 18
            str1 = sr.ReadLine
            ' Any line starting with END ends the table, and that line is not added.
            If str1 Like "END*" Then Exit For
            CalcRes = CalcRes & Cr & str1
        Next i
        CalcRes = CalcRes & Cr
        sr.Close()
        ' The question is added only to the prompt, so the clipboard receives the bare table.
        str1 = CalcRes & Cr & Cr & "クリップボードにコピーしますか？"
        If MsgBox(str1, MsgBoxStyle.YesNo, "解析結果の主要値表示") = vbYes Then
            Clipboard.SetData(DataFormats.Text, CalcRes)
        End If
    End Sub

    ''' <summary>
    ''' Reads the largest absolute value of three groups from the maxima table: Vm(1) from the
    ''' Ｆvx/Ｆvy/Ｆvz rows, Vm(2) from the next three rows and Vm(3) from the ten after those. It
    ''' turns each into rounding settings and writes a rounded copy of the result file to a name the
    ''' user picks.
    ''' </summary>
    Private Sub ResDataTreat()
        Dim kind(3), nx(3), j1, i As Integer
        Dim Vm(3), Vx, Vy, eps As Single
        Dim str1, str2, fileout As String
        ' Each maximum is scaled by eps to form the value passed to RoundPrep, so a maximum of
        ' 2500 gives 0.0025.
        eps = 0.000001
        str1 = ""
        Vm(1) = 0.0
        Vm(2) = 0.0
        Vm(3) = 0.0
        Dim sr As New System.IO.StreamReader(Fy)
Loop1:
        str1 = sr.ReadLine
        If str1 <> "＜パラメーター条件＞" Then GoTo Loop1
        Dim str() As String
        ' With KAnal = 0 the parameter block holds total time, time step, a skipped line and the
        ' output interval; otherwise one line is skipped and the output count is read directly.
        If KAnal = 0 Then
            str1 = sr.ReadLine
            str = str1.Split(",")
            Vx = str(1)   'トータル時間
            str1 = sr.ReadLine
            str = str1.Split(",")
            Vy = str(1)   '時間刻み
            str1 = sr.ReadLine
            str1 = sr.ReadLine
            str = str1.Split(",")
            j1 = str(1)   '出力間隔
            ' The 0.001 keeps a quotient like 99.9999 from truncating to 99; the last step is written
            ' even off the interval, so 100 steps with interval 5 give 20 outputs and with 11 give 10.
            Nout = Math.Ceiling(Int(Vx / Vy + 0.001) / j1)
        Else
            str1 = sr.ReadLine
            str1 = sr.ReadLine
            str = str1.Split(",")
            Nout = str(1)    '出力回数
        End If
Loop2:
        str1 = sr.ReadLine
        If str1 <> "＜最大値データ＞" Then GoTo Loop2
        ' Two header lines come before the data rows.
        str1 = sr.ReadLine
        str1 = sr.ReadLine
        ' At most four rows are read, and each force row is counted. The first row that is not a
        ' force row exits the loop and stays in str.
        For i = 1 To 4
            str1 = sr.ReadLine
            str = str1.Split(",")
            Select Case str(0)
                Case "Ｆvx", "Ｆvy", "Ｆvz"
                    NPmax = NPmax + 1    '節点数
                    Vx = str(1)
                    Vy = Math.Abs(Vx)
                    If Vy > Vm(1) Then Vm(1) = Vy
                Case Else
                    Exit For
            End Select
        Next i
        ' The row that ended the force loop is the first row of the second group, so it seeds
        ' Vm(2) directly; that row plus the two below make three rows.
        Vx = str(1)
        Vy = Math.Abs(Vx)
        Vm(2) = Vy
        For i = 1 To 2
            str1 = sr.ReadLine
            str = str1.Split(",")
            Vx = str(1)
            Vy = Math.Abs(Vx)
            If Vy > Vm(2) Then Vm(2) = Vy
        Next i
        ' Vm(3) can start at zero because absolute values are never negative.
        For i = 1 To 10
            str1 = sr.ReadLine
            str = str1.Split(",")
            Vx = str(1)
            Vy = Math.Abs(Vx)
            If Vy > Vm(3) Then Vm(3) = Vy
        Next i
        sr.Close()


        ' Index 0 of kind, nx and Vm is never used; groups 1 to 3 each get their own settings.
        For i = 1 To 3
            RoundPrep(kind(i), nx(i), Vm(i) * eps)
        Next i


        '関数設定
        KfileOK = 0
        str1 = "すべてのファイル(*.*)|*.*|計算結果ファイル(*."
        SaveFileDialog1.Filter = str1 & "rep)|*.rep"
        '設定の初期表示「インデックス 2 のフィルタ」
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.FileName = Fy
        SaveFileDialog1.CreatePrompt = True
        SaveFileDialog1.OverwritePrompt = True
        '表示
        SaveFileDialog1.ShowDialog()

        '保存処理
        If KfileOK > 0 Then
            fileout = SaveFileDialog1.FileName
            ' Writing to a buffer file first lets the user choose Fy itself as the output, which
            ' is still being read during the rewrite.
            str2 = DirOpen & "ResFileBuf.dat"
            ResFileMakeU(Fy, str2, kind, nx)

            ' File.Copy without overwrite fails when the target exists, so the old file is deleted
            ' first.
            If System.IO.File.Exists(fileout) Then
                System.IO.File.Delete(fileout)
            End If
            System.IO.File.Copy(str2, fileout)
            System.IO.File.Delete(str2)
            str1 = "端数処理した解析結果のファイル出力が終了しました。"
            MsgBox(str1, MsgBoxStyle.OkOnly, "ファイル出力理完了")
        End If
    End Sub

    ''' <summary>
    ''' Copies fyy to fxx line by line and rewrites only the numeric rows. Row counts come from
    ''' Nout, NPvib, Npoint, Ndim, NPmax and KAnal, so they must match the file's layout exactly or
    ''' later lines get misread.
    ''' </summary>
    Private Sub ResFileMakeU(ByVal fyy As String, ByVal fxx As String, ByVal kind() As Integer, ByVal nx() As Integer)
        Dim str1 As String = ""
        Dim parts() As String
        Dim it, ip, Nud, nu, nd, ic, k As Integer
        Dim vm As Single
        Dim sr As New System.IO.StreamReader(fyy)
        Dim sw As New System.IO.StreamWriter(fxx)
TimeDisp:
        ' Lines up to and including the vibration-load marker are copied unchanged.
        str1 = sr.ReadLine
        sw.WriteLine(str1)
        If str1 <> "＜振動外力データ＞" Then GoTo TimeDisp
        ' There are Nout + 1 blocks, so Nout = 20 gives 21. Each block after the first begins with
        ' two extra lines.
        For it = 0 To Nout
            If it > 0 Then
                For ic = 1 To 2
                    str1 = sr.ReadLine
                    sw.WriteLine(str1)
                Next ic
            End If
            str1 = sr.ReadLine
            sw.WriteLine(str1)
            ' A line reading "  なし" means this block has no load rows; otherwise NPvib rows
            ' follow.
            If str1 <> "  なし" Then
                nu = NPvib
                For ip = 1 To nu
                    str1 = sr.ReadLine
                    parts = str1.Split(",")
                    vm = parts(0)
                    ic = parts(1)
                    ' The first two fields are reformatted through Single and Str (which puts a
                    ' space before non-negative numbers) but are not rounded.
                    str1 = Str(vm) & ",  " & Str(ic)
                    nd = Ndim
                    For k = 1 To nd
                        vm = parts(k + 1)
                        ' Load components are rounded only when KAnal = 1; otherwise they pass
                        ' through the Single conversion unchanged.
                        If KAnal = 1 Then
                            RoundTreat(kind(1), nx(1), vm)
                        End If
                        str1 = str1 & ",  " & Str(vm)
                    Next k
                    sw.WriteLine(str1)
                Next ip
            End If
            For ic = 1 To 2
                str1 = sr.ReadLine
                sw.WriteLine(str1)
            Next ic

            ' Npoint rows follow, with Ndim components each, rounded using the group 2 settings.
            nu = Npoint
            For ip = 1 To nu
                str1 = sr.ReadLine
                parts = str1.Split(",")
                vm = parts(0)
                ic = parts(1)
                str1 = Str(vm) & ",  " & Str(ic)
                nd = Ndim
                For k = 1 To nd
                    vm = parts(k + 1)
                    RoundTreat(kind(2), nx(2), vm)
                    str1 = str1 & ",  " & Str(vm)
                Next k
                sw.WriteLine(str1)
            Next ip
            For ic = 1 To 2
                str1 = sr.ReadLine
                sw.WriteLine(str1)
            Next ic
            nu = Npoint
            For ip = 1 To nu
                str1 = sr.ReadLine
                parts = str1.Split(",")
                vm = parts(0)
                ic = parts(1)
                str1 = Str(vm) & ",  " & Str(ic)
                ' Ten values per row are rounded using the group 3 settings.
                For k = 1 To 10
                    vm = parts(k + 1)
                    RoundTreat(kind(3), nx(3), vm)
                    str1 = str1 & ",  " & Str(vm)
                Next k
                sw.WriteLine(str1)
            Next ip
            str1 = sr.ReadLine
            sw.WriteLine(str1)
        Next it
        ' When KAnal = 1, three extra lines come before the maxima header.
        If KAnal = 1 Then
            For ic = 1 To 3
                str1 = sr.ReadLine
                sw.WriteLine(str1)
            Next ic
        End If
        For ic = 1 To 3
            str1 = sr.ReadLine
            sw.WriteLine(str1)
        Next ic
        ' Maxima rows come in the same order ResDataTreat scanned them: NPmax force rows, Ndim
        ' rows, then ten rows.
        Nud = NPmax
        ' The end of the For range is evaluated once, so reusing Nud inside the loop does not
        ' change the count.
        For it = 1 To Nud
            str1 = sr.ReadLine
            parts = str1.Split(",")
            vm = parts(1)
            RoundTreat(kind(1), nx(1), vm)
            str1 = parts(0) & ",  "
            ' Fields are padded to columns 10, 30 and 42. The text before each column must be
            ' shorter than that column, or Space gets a negative count and raises an error.
            str1 = str1 & Space(10 - Len(str1)) & Str(vm) & ",  "
            Nud = parts(2)
            str1 = str1 & Space(30 - Len(str1)) & Str(Nud) & ",  "
            vm = parts(3)
            str1 = str1 & Space(42 - Len(str1)) & Str(vm)
            sw.WriteLine(str1)
        Next it
        nu = Ndim
        For ip = 1 To nu
            str1 = sr.ReadLine
            parts = str1.Split(",")
            vm = parts(1)
            RoundTreat(kind(2), nx(2), vm)
            str1 = parts(0) & ",  "
            str1 = str1 & Space(10 - Len(str1)) & Str(vm) & ",  "
            nd = parts(2)
            str1 = str1 & Space(30 - Len(str1)) & Str(nd) & ",  "
            vm = parts(3)
            str1 = str1 & Space(42 - Len(str1)) & Str(vm)
            sw.WriteLine(str1)
        Next ip
        For ic = 1 To 10
            str1 = sr.ReadLine
            parts = str1.Split(",")
            vm = parts(1)
            RoundTreat(kind(3), nx(3), vm)
            str1 = parts(0) & ",  "
            str1 = str1 & Space(10 - Len(str1)) & Str(vm) & ",  "
            nd = parts(2)
            str1 = str1 & Space(30 - Len(str1)) & Str(nd) & ",  "
            vm = parts(3)
            str1 = str1 & Space(42 - Len(str1)) & Str(vm)
            sw.WriteLine(str1)
        Next ic

        ' The closing line is copied as the last line.
        str1 = sr.ReadLine
        sw.WriteLine(str1)

        sr.Close()
        sw.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim kt, ki As Integer
        Dim str1, fio As String
        Fm = TextBox1.Text
        Fy = TextBox2.Text
        ' Each file is opened and closed only to test that it can be read; kt 1 is the input file
        ' and kt 2 is the result file.
        For kt = 1 To 2
            If kt = 1 Then
                fio = Fm
            Else
                fio = Fy
            End If
            Try
                Dim sr As New System.IO.StreamReader(fio)
                sr.Close()
            Catch
                If kt = 1 Then
                    str1 = "入力"
                Else
                    str1 = "結果"
                End If
                str1 = str1 & "データファイルが開けません！"
                MsgBox(str1, vbOKOnly, "オープンエラー")
                Exit Sub
            End Try
        Next kt

        ki = 0
        Try
            DfileInputU(Fm)
        Catch ex As Exception
            ki = -1
        End Try
        If ki < 0 Then
            str1 = "入力データファイルを読み込めません！"
            MsgBox(str1, vbOKOnly, "ファイルエラー")
            Exit Sub
        End If
        ' Title is saved here and restored after the structure file is read, so the input file's
        ' title is kept.
        str1 = Title

        ki = 0
        Try
            Dfile2InputU(Fstruct)
        Catch ex As Exception
            ki = -1
        End Try
        If ki < 0 Then
            str1 = "構造データファイルを読み込めません！"
            MsgBox(str1, vbOKOnly, "ファイルエラー")
            Exit Sub
        End If
        Title = str1

        ' ki = 0 after this call means the result file has no data.
        CfileInputU(Fy, ki, -1)
        If ki = 0 Then
            str1 = "計算結果ファイルにデータがありません！"
            MsgBox(str1, vbOKOnly, "ファイルエラー")
            Exit Sub
        End If

        ' The arrays are sized from Npoint, so this must come after the files are read.
        ReDim Tdisp(Npoint, 3)
        ReDim Xnew(Npoint)
        ReDim Ynew(Npoint)
        ReDim Znew(Npoint)
        Elem3DPrep()

        ' For example, Ndim 3 and Npoint 200 give Nall = 600 entries in Tu.
        Nall = Ndim * Npoint
        ReDim Tu(Nall)

        TmpFileOut()

        ' KindPost values 1, 2 and any value not listed open FEM3VRPos1; values 6 and 7 run their
        ' task inside this form.
        Select Case KindPost
            Case 3
                Dim FEM3VRPos7Dlg As New FEM3VRPos7
                FEM3VRPos7Dlg.Show()
            Case 4
                Dim FEM3VRPos9Dlg As New FEM3VRPos9
                FEM3VRPos9Dlg.Show()
            Case 5
                ' Fourier analysis is offered only when KAnal = 0.
                If KAnal > 0 Then
                    str1 = "周波数応答のフーリエ変換には対応していません！"
                    MsgBox(str1, vbOKOnly, "ファイルエラー")
                    Exit Sub
                End If
                Dim FEM3VRPosFDlg As New FEM3VRPosF
                FEM3VRPosFDlg.Show()
            Case 6
                ResDataTreat()
            Case 7
                ResDataKeyDisp()
            Case Else
                Dim FEM3VRPos1Dlg As New FEM3VRPos1
                FEM3VRPos1Dlg.Show()
        End Select

        ' The launcher closes once its task has started or finished.
        Me.Close()

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim fbase As String
        fbase = ""
        ' The reset means only a confirmed dialog, through the FileOk handler, changes the names.
        KfileOK = 0

        Dim str2 As String
        '関数設定
        str2 = "すべてのファイル(*.*)|*.*|データファイル(*.dat)|*.dat"
        OpenFileDialog1.Filter = str2
        '設定の初期表示「インデックス 2 のフィルタ」
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.FileName = Fm
        '表示
        OpenFileDialog1.ShowDialog()

        If KfileOK > 0 Then
            Fm = OpenFileDialog1.FileName
            TextBox1.Text = Fm
            If Fm <> "" Then
                ' A new input file also resets the result name to its base name plus .rep.
                FileName(Fm, fbase)
                Fy = fbase & ".rep"
                TextBox2.Text = Fy
            End If
        End If
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        KfileOK = 0
        Dim str1 As String
        '関数設定
        str1 = "すべてのファイル(*.*)|*.*|計算結果ファイル(*.rep)|*.rep"
        OpenFileDialog1.Filter = str1
        '設定の初期表示「インデックス 2 のフィルタ」
        OpenFileDialog1.FilterIndex = 2
        ' The current result name is preselected only when one exists.
        If TextBox2.Text <> "" Then
            OpenFileDialog1.FileName = TextBox2.Text
        End If
        '表示
        OpenFileDialog1.ShowDialog()
        If KfileOK > 0 Then
            Fy = OpenFileDialog1.FileName
            TextBox2.Text = Fy
        End If
    End Sub

    Private Sub FEM3VRPost_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim fbase As String = ""
        ' Values outside 1 to 7 leave the label as set in the designer.
        Select Case KindPost
            Case 1
                Label1.Text = "等高線図の作成"
            Case 2
                Label1.Text = "変位図の作成"
            Case 3
                Label1.Text = "グラフデータの作成"
            Case 4
                Label1.Text = "アニメーションの設定"
            Case 5
                Label1.Text = "一般応答変位の周波数分析の設定"
            Case 6
                Label1.Text = "解析結果の端数処理"
            Case 7
                Label1.Text = "解析結果の主要値表示"
        End Select

        ' TmpFileIn is called only when no input name is set yet.
        If Fm = "" Then
            TmpFileIn()
        End If

        TextBox1.Text = Fm
        ' Fy is derived only when it is empty, so an earlier result choice is kept.
        If Fm <> "" And Fy = "" Then
            FileName(Fm, fbase)
            Fy = fbase & ".rep"
        End If
        TextBox2.Text = Fy
    End Sub


    ''' <summary>
    ''' FileOk fires only on confirmation, and together with the save-dialog handler below it is the
    ''' only place KfileOK becomes 1.
    ''' </summary>
    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        KfileOK = 1
    End Sub

    Private Sub SaveFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk
        KfileOK = 1
    End Sub
End Class
