''' <summary>
''' 一般応答（KAnal 0）の1節点・1方向の変位の時刻歴を計算結果ファイルから読み、離散フーリエ変換した
''' 振動数ごとの振幅をファイルへ出力する
''' </summary>
Public Class FEM3VRPosF

    ''' <summary>
    ''' On opening, the node number from the previous run is reused and Z is the default direction.
    ''' The output name is the input data name without its extension plus -Freq.txt, so
    ''' beam-time.dat gives beam-time-Freq.txt.
    ''' </summary>
    Private Sub FEM3VRPosF_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim s As String = ""
        ProgressBar1.Visible = False
        ' NPgraph is shared between forms, so a value outside 1..Npoint (for example one left from
        ' a larger model) falls back to node 1.
        If NPgraph < 1 Or NPgraph > Npoint Then NPgraph = 1
        TextBox1.Text = Str(NPgraph)
        RadioButton3.Checked = True
        FileName(Fm, s)
        TextBox2.Text = s & "-Freq.txt"
    End Sub

    ''' <summary>変位の時刻歴を読む（出力間隔 DTime·Nstep からずれる最終ステップは除く）</summary>
    Private Function DispHistory(ByVal np As Integer, ByVal kd As Integer) As List(Of Single)
        ' Each step block gives one sample. The time comes from column 2 of the step header. After
        ' the ＜変位データ＞ marker, the heading and nodes 1..np-1 are skipped, so the next line is node
        ' np; its column kd+1 holds δX, δY or δZ for kd 1, 2, 3.
        Dim u As New List(Of Single)
        Dim str1 As String
        Dim a() As String
        Dim i As Integer
        Dim t, tb As Single
        Using sr As New System.IO.StreamReader(Fy)
            Do
                str1 = sr.ReadLine()
                If str1 Is Nothing Then Exit Do
                a = str1.Split(",")
                If a(0) = "＜時間メッシュ番号、時間＞" Then
                    t = CSng(a(2))
                    ' The first step has nothing to compare with. After that, a gap below 0.999 of
                    ' the output interval ends reading: with an interval of 0.001, a last step
                    ' only 0.0004 after the previous one is dropped. Small rounding in the written
                    ' times still passes.
                    If u.Count > 0 And t - tb < DTime * Nstep * 0.999 Then Exit Do
                    tb = t
                    Do
                        str1 = sr.ReadLine()
                    Loop Until str1 = "＜変位データ＞" Or str1 Is Nothing
                    ' If the file ends before the displacement block, the samples read so far are
                    ' returned.
                    If str1 Is Nothing Then Exit Do
                    For i = 1 To np
                        str1 = sr.ReadLine()
                    Next i
                    u.Add(CSng(sr.ReadLine().Split(",")(kd + 1)))
                End If
            Loop
        End Using
        Return u
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim np, kd, n, i, k As Integer
        Dim dt, re, im, amp As Double
        Dim u As List(Of Single)
        np = Val(TextBox1.Text)
        If np < 1 Or np > Npoint Then
            MsgBox("節点番号が間違っています！", MsgBoxStyle.OkOnly, "入力エラー")
            Exit Sub
        End If
        NPgraph = np
        ' kd is 1, 2, 3 for X, Y, Z; it picks both the column read in DispHistory and the Choose
        ' label written below.
        kd = IIf(RadioButton1.Checked, 1, IIf(RadioButton2.Checked, 2, 3))
        u = DispHistory(np, kd)
        n = u.Count
        ' Samples are one output interval apart, so bin k lies at k/(n·dt) Hz. For example, n = 30
        ' and dt = 0.001 give steps of 33.3 Hz up to 500 Hz at k = 15.
        dt = DTime * Nstep
        ProgressBar1.Visible = True
        Using sw As New System.IO.StreamWriter(TextBox2.Text)
            ' This is needed because DoEvents in the loop lets queued clicks run while the file is
            ' still being written.
            Button1.Enabled = False : Button2.Enabled = False  '作成中の再度の設定・中止を止める
            sw.WriteLine("＜＜3D振動応答解析結果の周波数分析データ＞＞")
            sw.WriteLine(Title)
            sw.WriteLine("［入力データファイル］," & Fm)
            sw.WriteLine("［解析結果ファイル］," & Fy)
            sw.WriteLine("節点番号," & Str(np))
            sw.WriteLine("変位の方向," & Choose(kd, "δX", "δY", "δZ"))
            sw.WriteLine("振動数（Hz）,振幅")
            '振幅：A(k) = (2/n)|Σ u(i)·exp(-2πi·k·i/n)|（k = 0 と n/2 は 1/n）
            For k = 0 To n \ 2
                ' This is a direct DFT: each bin sums all n samples, so the work grows as n².
                re = 0 : im = 0
                For i = 0 To n - 1
                    re += u(i) * Math.Cos(2 * Math.PI * k * i / n)
                    im -= u(i) * Math.Sin(2 * Math.PI * k * i / n)
                Next i
                amp = Math.Sqrt(re * re + im * im) / n
                ' Only bins that have a mirror partner are doubled. For u = 1, 0, -1, 0 (n = 4), k
                ' = 1 gives re = 2, so amp = 2/4·2 = 1, the amplitude of that cosine.
                If k > 0 And 2 * k < n Then amp *= 2
                sw.WriteLine(Str(CSng(k / (n * dt))) & ",  " & Str(CSng(amp)))
                ' The bar reaches 100 on the last bin, k = n\2.
                ProgressBar1.Value = 100 * (k + 1) / (n \ 2 + 1)  ' プログレスバーの更新
                Application.DoEvents()
            Next k
            sw.WriteLine("END")
        End Using
        MsgBox("周波数分析データをファイル出力しました。", MsgBoxStyle.OkOnly, "計算終了")
        ' The form closes after each successful write, so another analysis reopens it from the
        ' start.
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The dialog starts from the current name with the .txt filter selected; FilterIndex is
    ''' 1-based, so 2 is the second entry. Cancelling leaves TextBox2 unchanged.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        SaveFileDialog1.Filter = "すべてのファイル(*.*)|*.*|周波数分析ファイル(*.txt)|*.txt"
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.FileName = TextBox2.Text
        SaveFileDialog1.OverwritePrompt = True
        If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then TextBox2.Text = SaveFileDialog1.FileName
    End Sub
End Class
