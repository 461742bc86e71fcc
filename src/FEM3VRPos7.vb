''' <summary>
''' Builds graph data from a 3D vibration response result file, for one of two graph kinds. Load and
''' the radio-button handlers set the controls from shared settings (KindGraph, KvalueG, NPgraph,
''' Fgraph), and Button1 writes the user's choices back into them. For the one-node kind, Button1
''' calls GDataMakeU, which reads Fy step by step and writes one comma-separated row per step for
''' node NPgraph into Fgraph. For the many-node kind, it stores the chosen variable in KvalueG and
''' opens FEM3VRPos8 instead. Button3 only changes the output path, so it must be used before
''' Button1 to take effect.
''' </summary>
Public Class FEM3VRPos7

    ''' <summary>
    ''' Writes five header lines and a 14-column title row, then scans Fy for step markers. For each
    ''' step it takes node NPgraph's row from the displacement block and from the stress block, and
    ''' writes time (KAnal 0) or angle plus 3 displacements and 10 stresses. Each block must hold a
    ''' title line followed by exactly Npoint node rows, because the node is found by counting
    ''' lines, not by matching its number.
    ''' </summary>
    Private Sub GDataMakeU()
        '入力された情報により時間応答解析データをグラフデータファイルへ蓄積する。

        Dim smsg As String
        Dim i, icount, icount_end, icount_now As Integer

        ' Index 0 holds the time or angle label and 1 to 13 the value names, giving the same 14
        ' columns that each data row has.
        Dim strsp(13) As String
        ' Only indices 1 to Ndim are filled from the file; index 0 is unused.
        Dim dsp(3) As Single
        Dim sdata() As String
        ' Indices 1 to 10 take the stress fields; index 0 is unused.
        Dim stress(10) As Single

        ProgressBar1.Visible = True  ' プログレスバーの表示

        'ファイルを準備する
        Dim smsgW As System.IO.StreamWriter
        ' A StreamWriter opened on a path replaces any existing file at Fgraph.
        smsgW = New System.IO.StreamWriter(Fgraph)

        smsg = "＜＜3D振動応答解析結果のグラフデータ＞＞"
        smsgW.WriteLine(smsg)
        '分析条件（第２行)
        smsgW.WriteLine(Title)
        smsg = "［入力データファイル］," & Fm
        smsgW.WriteLine(smsg)
        smsg = "［解析結果ファイル］," & Fy
        smsgW.WriteLine(smsg)
        ' Str puts a leading space before non-negative numbers, e.g. Str(5) gives " 5".
        smsg = "節点番号," & Str(NPgraph)
        smsgW.WriteLine(smsg)

        '第６行　項目名（タイトル）
        If KAnal = 0 Then
            strsp(0) = "時間"
            ' Number of output rows, used only to scale the progress bar. The last step is written
            ' even off the Nstep grid, so e.g. 60 steps with Nstep 11 give 6 + 1 = 7 rows.
            icount_end = Math.Ceiling(Int(TimeMax / DTime + 0.001) / Nstep) + 1
        Else
            strsp(0) = "角度"
            ' Sets the expected row count for the progress bar only, e.g. NdivCyc 36 gives 37.
            icount_end = NdivCyc + 1
        End If
        strsp(1) = "δX"
        strsp(2) = "δY"
        strsp(3) = "δZ"
        strsp(4) = "σx"
        strsp(5) = "σy"
        strsp(6) = "σz"
        strsp(7) = "τxy"
        strsp(8) = "τyz"
        strsp(9) = "τzx"
        strsp(10) = "σmax"
        strsp(11) = "σmin"
        strsp(12) = "τmax"
        strsp(13) = "σmises"
        smsg = strsp(0)
        For i = 1 To 13
            smsg = smsg & "," & strsp(i)
        Next i
        smsgW.WriteLine(smsg)


        '解析結果ファイルを読み込む
        Dim smsgR As System.IO.StreamReader
        ' Fy is read strictly forward, and each pass of the outer loop consumes one whole step:
        ' marker line, displacement block, then stress block.
        smsgR = New System.IO.StreamReader(Fy)
        Try
            Button1.Enabled = False : Button2.Enabled = False  '作成中の再度の設定・中止を止める
            icount = 0
            icount_now = 0
            Do

                Dim iMesh As Integer
                Dim fTime, fAngN As Single


                ' Peek returning -1 means no input is left; icount serves only as the end flag
                ' tested right after this block.
                If smsgR.Peek = -1 Then
                    icount = 1 'ファイルの終わり
                Else
                    'ステップ情報の読み込み
                    smsg = smsgR.ReadLine()
                    sdata = smsg.Split(New [Char]() {","c})
                    If KAnal = 0 Then
                        ' Any line that is not the step marker is skipped. Continue Do returns to
                        ' the Peek check of the outer loop.
                        If sdata(0) = "＜時間メッシュ番号、時間＞" Then
                        Else
                            Continue Do  '先頭へ戻る
                        End If
                        ' The string field is converted implicitly; a non-numeric field throws,
                        ' which ends the run through Finally without writing END.
                        iMesh = sdata(1)
                        fTime = sdata(2)
                        TimeNew = fTime
                    Else
                        If sdata(0) = "＜周期内メッシュ番号、角度、周期内時間＞" Then
                        Else
                            Continue Do  '先頭へ戻る
                        End If
                        iMesh = sdata(1)
                        fAngN = sdata(2)
                        ' In cyclic mode the marker carries mesh number, angle and time in fields
                        ' 1 to 3; AngleN and TimeNew are shared and keep the last step's values
                        ' afterwards.
                        fTime = sdata(3)
                        AngleN = fAngN
                        TimeNew = fTime
                    End If
                End If
                If icount = 1 Then Exit Do

                '変位
                Do
                    smsg = smsgR.ReadLine()
                Loop Until (smsg = "＜変位データ＞") Or smsg Is Nothing
                If smsg Is Nothing Then Exit Do 'ファイルの終わり
                '1節点目はタイトル
                smsg = smsgR.ReadLine()
                '途中をスキップ
                If NPgraph > 1 Then
                    ' Skips nodes 1 to NPgraph-1, so the next line is node NPgraph's row; e.g.
                    ' NPgraph 4 skips three lines after the title.
                    For i = 1 To NPgraph - 1
                        smsg = smsgR.ReadLine()
                    Next i
                End If

                smsg = smsgR.ReadLine()
                sdata = smsg.Split(New [Char]() {","c})
                For i = 1 To Ndim
                    ' Fields 0 and 1 are passed over, so component i is field i+1; e.g. with Ndim
                    ' 3, fields 2, 3 and 4 become δX, δY and δZ.
                    dsp(i) = sdata(i + 1)
                Next i
                If NPgraph < Npoint Then
                    ' Consumes the rest of the block so the stream sits past the last node row;
                    ' with NPgraph equal to Npoint, nothing is skipped.
                    For i = NPgraph + 1 To Npoint
                        smsg = smsgR.ReadLine()
                    Next i
                End If

                '応力
                Do
                    smsg = smsgR.ReadLine()
                Loop Until (smsg = "＜応力データ＞") Or smsg Is Nothing
                If smsg Is Nothing Then Exit Do 'ファイルの終わり
                'タイトル
                smsg = smsgR.ReadLine()
                '途中をスキップ
                If NPgraph > 1 Then
                    For i = 1 To NPgraph - 1
                        smsg = smsgR.ReadLine()
                    Next i
                End If

                smsg = smsgR.ReadLine()
                sdata = smsg.Split(New [Char]() {","c})
                For i = 1 To 10
                    ' Reads ten stress values from fields 2 to 11, in the order of the title
                    ' columns σx to σmises.
                    stress(i) = sdata(i + 1)
                Next i
                If NPgraph < Npoint Then
                    For i = NPgraph + 1 To Npoint
                        smsg = smsgR.ReadLine()
                    Next i
                End If

                'ファイルに書き込み
                If KAnal = 0 Then
                    smsg = Str(TimeNew)  '時間
                Else
                    smsg = Str(AngleN)  '角度
                End If
                For i = 1 To 3
                    smsg = smsg & ",  " & Str(dsp(i))
                Next i
                For i = 1 To 10
                    smsg = smsg & ",  " & Str(stress(i))
                Next i
                smsgW.WriteLine(smsg)

                icount_now = icount_now + 1
                ' Gives the percentage of expected rows; e.g. 3 of 7 gives 42.857, which is
                ' rounded to 43 when stored in Value.
                ProgressBar1.Value = 100 * icount_now / icount_end  ' プログレスバーの更新
                Application.DoEvents()
            Loop
            ' END follows the last data row; an exception inside the loop skips it, though Finally
            ' still closes both files.
            smsgW.WriteLine("END")
        Finally
            'ファイルを閉じる
            smsgR.Close()
            smsgW.Close()
            Button1.Enabled = True : Button2.Enabled = True
        End Try

    End Sub

    Private Sub FEM3VRPos7_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim s As String
        'オリジナルファイル名の取得
        s = ""

        ProgressBar1.Visible = False  ' プログレスバーの表示

        ' KindGraph 0 is treated as unset and defaults to the one-node graph.
        If KindGraph = 0 Then KindGraph = 1   'グラフの種類（1:1節点の多変量グラフ,2:多節点変数）
        If KindGraph = 1 Then
            RadioButton1.Checked = True
            '２，３次元に適したグラフ
            GroupBox2.Visible = False
            Label4.Text = "節点番号"
            Label6.Visible = False
        Else
            '節点数に対して変数が１のグラフ
            RadioButton2.Checked = True
            GroupBox2.Visible = True
            Label4.Text = "節点の数"
            Label6.Visible = True

            ' RadioButton15 is the σmises choice (KvalueG 13) and is offered only for Kversion 2.
            Select Case Kversion
                Case 1  '陰解法
                    RadioButton15.Visible = False
                    RadioButton15.Enabled = False
                Case 2  '陽解法
                    RadioButton15.Visible = True
                    RadioButton15.Enabled = True
            End Select
            ' With Kversion 1, a stored σmises choice (13), whose button is hidden, is reset to δX (1).
            If KvalueG = 0 Then
                KvalueG = 1
            ElseIf Kversion = 1 And KvalueG > 12 Then
                KvalueG = 1
            End If
            ' RadioButton3 to RadioButton15 stand for KvalueG 1 to 13 in order; Button1_Click and
            ' RadioButton2_Click use the same mapping.
            Select Case KvalueG
                Case 1
                    RadioButton3.Checked = True
                Case 2
                    RadioButton4.Checked = True
                Case 3
                    RadioButton5.Checked = True
                Case 4
                    RadioButton6.Checked = True
                Case 5
                    RadioButton7.Checked = True
                Case 6
                    RadioButton8.Checked = True
                Case 7
                    RadioButton9.Checked = True
                Case 8
                    RadioButton10.Checked = True
                Case 9
                    RadioButton11.Checked = True
                Case 10
                    RadioButton12.Checked = True
                Case 11
                    RadioButton13.Checked = True
                Case 12
                    RadioButton14.Checked = True
                Case 13
                    RadioButton15.Checked = True
            End Select
        End If

        TextBox1.Text = Str(NPgraph)

        'オリジナルファイルをもとに出力ファイル名を作成する
        FileName(Fm, s)
        ' E.g. if s comes back as C:\a\model, the proposed file is C:\a\model-Graph.txt.
        Fgraph = s & "-Graph.txt"
        TextBox2.Text = Fgraph


    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        '「設定」をクリックした時
        'グラフの種類
        If RadioButton1.Checked = True Then
            KindGraph = 1
        Else
            KindGraph = 2
        End If
        '初期値の取得
        NPgraph = Val(TextBox1.Text)  'グラフデータを作成する節点位置（節点番号)

        If KindGraph = 1 Then
            '１節点多変量グラフの範囲

            If NPgraph < 1 Or NPgraph > Npoint Then
                MsgBox("節点番号が間違っています！", MsgBoxStyle.OkOnly, "入力エラー")
                Exit Sub
            End If

        Else
            '多節点１変数グラフの範囲
            If NPgraph < 1 Then
                NPgraph = 1
            ElseIf NPgraph > 20 Then
                NPgraph = 20
            End If
        End If

        'グラフデータの出力ファイル名の設定
        Fgraph = TextBox2.Text

        If KindGraph = 1 Then
            '１節点多変量グラフの場合

            'グラフデータファイルの作成
            GDataMakeU()
            '完了メッセージ
            MsgBox("グラフデータをファイル出力しました。", MsgBoxStyle.OkOnly, "計算終了")
        Else
            '多節点１変数グラフの場合

            '変数種類の設定
            If RadioButton3.Checked = True Then
                KvalueG = 1
            ElseIf RadioButton4.Checked = True Then
                KvalueG = 2
            ElseIf RadioButton5.Checked = True Then
                KvalueG = 3
            ElseIf RadioButton6.Checked = True Then
                KvalueG = 4
            ElseIf RadioButton7.Checked = True Then
                KvalueG = 5
            ElseIf RadioButton8.Checked = True Then
                KvalueG = 6
            ElseIf RadioButton9.Checked = True Then
                KvalueG = 7
            ElseIf RadioButton10.Checked = True Then
                KvalueG = 8
            ElseIf RadioButton11.Checked = True Then
                KvalueG = 9
            ElseIf RadioButton12.Checked = True Then
                KvalueG = 10
            ElseIf RadioButton13.Checked = True Then
                KvalueG = 11
            ElseIf RadioButton14.Checked = True Then
                KvalueG = 12
            ElseIf RadioButton15.Checked = True Then
                KvalueG = 13
            End If



            'データグラフ作成へ
            Dim FEM3VRPos8Dlg As New FEM3VRPos8
            ' Show is modeless, so this form closes right after FEM3VRPos8 opens, without waiting
            ' for it.
            FEM3VRPos8Dlg.Show()

        End If

        Me.Close()

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        '「中止」をクリックした時
        Me.Close()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        'ファイルを出力する

        KfileOK = 0

        SaveFileDialog1.Filter = "すべてのファイル(*.*)|*.*|" + _
            "グラフ用ファイル(*.txt)" + _
            "|*.txt"

        ' FilterIndex is 1-based, so 2 selects the *.txt entry.
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.FileName = Fgraph
        ' CreatePrompt asks before creating a file that does not exist; OverwritePrompt asks
        ' before replacing one that does.
        SaveFileDialog1.CreatePrompt = True
        SaveFileDialog1.OverwritePrompt = True
        ' Only an OK result changes Fgraph and TextBox2; Cancel keeps the old name.
        If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then KfileOK = 1

        If KfileOK > 0 Then
            Fgraph = SaveFileDialog1.FileName
            TextBox2.Text = Fgraph
        End If
    End Sub

    Private Sub RadioButton1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButton1.Click
        '１節点多変量グラフ
        GroupBox2.Visible = False
        Label4.Text = "節点番号"
        Label6.Visible = False
    End Sub

    Private Sub RadioButton2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButton2.Click
        '多節点１変数グラフ
        GroupBox2.Visible = True
        Label4.Text = "節点の数"
        Label6.Visible = True
        If KvalueG = 0 Then KvalueG = 1
        Select Case KvalueG
            Case 1
                RadioButton3.Checked = True
            Case 2
                RadioButton4.Checked = True
            Case 3
                RadioButton5.Checked = True
            Case 4
                RadioButton6.Checked = True
            Case 5
                RadioButton7.Checked = True
            Case 6
                RadioButton8.Checked = True
            Case 7
                RadioButton9.Checked = True
            Case 8
                RadioButton10.Checked = True
            Case 9
                RadioButton11.Checked = True
            Case 10
                RadioButton12.Checked = True
            Case 11
                RadioButton13.Checked = True
            Case 12
                RadioButton14.Checked = True
            Case 13
                RadioButton15.Checked = True
        End Select
    End Sub

    Private Sub OpenFileDialog1_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        KfileOK = 1
    End Sub
End Class
