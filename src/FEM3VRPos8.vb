' Lets the user confirm or edit the nodes to graph, then copies each output step's response values
' for those nodes from the analysis result file into a comma-separated graph file. Load fills a
' two-column grid from NPgraph and KPgraph. Button1 reads the grid back into KPgraph, rejects node
' numbers that are out of range or repeated, runs GDataMake2U and closes the form. GDataMake2U
' writes headings and a label row, then, for each time or angle marker in Fy, skips to the
' displacement or stress block and writes one row with the chosen component at every selected
' node.
Option Strict Off
Option Explicit On
Imports System.IO


Public Class FEM3VRPos8
    Inherits System.Windows.Forms.Form

    Private Sub GDataMake2U()

        '*****  Xデータファイルの作成

        Dim i, j, j1, j2, ID As Integer
        Dim S1 As String
        ' Slot 0 holds the axis label and slots 1 to NPgraph hold one label per node. ArrayX is
        ' filled from index 1, and its size of 10 fits the ten stress columns.
        Dim NXstring() As String = New String(NPgraph) {}
        Dim ArrayX(10) As Single
        Dim ArrayX2(Npoint) As Single
        Dim ArrayY(NPgraph) As Single
        Dim iRowXY As Integer
        Dim NXmax As Integer

        ProgressBar1.Visible = True
        Dim Fs23 As New StreamWriter(Fgraph)

        '*****  ヘディングの設定
        S1 = "＜＜3D振動応答解析結果のグラフデータ２＞＞"
        Fs23.WriteLine(S1)
        Fs23.WriteLine(Title)                                      '(15)見出し
        S1 = "［入力ﾃﾞｰﾀﾌｧｲﾙ］," + Fm
        Fs23.WriteLine(S1)
        S1 = "［解析結果ﾌｧｲﾙ］," + Fy
        Fs23.WriteLine(S1)
        S1 = "節点の数," + Str(NPgraph)
        Fs23.WriteLine(S1)

        '*****  対象変数選択
        Select Case KvalueG
            ' KvalueG 1 to 3 pick a displacement column and 4 to 13 pick a stress column. For
            ' example, KvalueG 7 gives ID 4, the fourth stress value of each row.
            Case 1
                S1 = "δX" : ID = 1
            Case 2
                S1 = "δY" : ID = 2
            Case 3
                S1 = "δZ" : ID = 3
            Case 4
                S1 = "σx" : ID = 1
            Case 5
                S1 = "σy" : ID = 2
            Case 6
                S1 = "σz" : ID = 3
            Case 7
                S1 = "τxy" : ID = 4
            Case 8
                S1 = "τyz" : ID = 5
            Case 9
                S1 = "τzx" : ID = 6
            Case 10
                S1 = "σmax" : ID = 7
            Case 11
                S1 = "σmin" : ID = 8
            Case 12
                S1 = "τmax" : ID = 9
            Case 13
                S1 = "σmises" : ID = 10
        End Select
        S1 = "対象変数," + S1
        Fs23.WriteLine(S1)

        '*****  ラベル
        If KAnal = 0 Then
            NXstring(0) = "時間"
            ' One row per output step, the last one even off the Nstep grid, e.g. 60 steps with
            ' Nstep 11 give 6 + 1 = 7 rows.
            NXmax = Math.Ceiling(Int(TimeMax / DTime + 0.001) / Nstep) + 1
        Else
            NXstring(0) = "角度"
            NXmax = NdivCyc + 1
        End If
        For i = 1 To NPgraph
            NXstring(i) = "節点" + LTrim(Str(KPgraph(i)))
        Next i
        S1 = NXstring(0)
        For i = 1 To NPgraph
            S1 = S1 + "," + NXstring(i)
        Next i
        Fs23.WriteLine(S1)

        Dim Fs17 As New StreamReader(Fy)
        Dim CsvData As String()
        Try
            Button1.Enabled = False : Button2.Enabled = False  '作成中の再度の設定・戻るを止める
            iRowXY = 0
            j1 = 0
            j = 0
            Do

                '*****  時間データ・角度データ読み込み
                Do
                    ' Peek returning -1 means no further step markers, so j1 = 1 ends the outer
                    ' loop and the file is finished with END.
                    If Fs17.Peek() = -1 Then
                        j1 = 1
                        Exit Do
                    End If
                    S1 = Fs17.ReadLine()
                    CsvData = S1.Split(",")

                    '*****  時間データ・角度データ読み込み
                    If KAnal = 0 Then
                        If CsvData(0) = "＜時間メッシュ番号、時間＞" Then
                            ' The step number is read into j2, but j2 is then reused as a loop
                            ' counter, so only TimeNew or AngleN reaches the output row.
                            j2 = CInt(CsvData(1))
                            TimeNew = CSng(CsvData(2))
                            Exit Do
                        End If
                    Else
                        If CsvData(0) = "＜周期内メッシュ番号、角度、周期内時間＞" Then
                            j2 = CInt(CsvData(1))
                            AngleN = CSng(CsvData(2))
                            TimeNew = CSng(CsvData(3))
                            Exit Do
                        End If
                    End If
                Loop
                If j1 = 1 Then Exit Do

                '*****  変位データ、応力データの読み込み
                If KvalueG < 4 Then       '変位
                    ' This is the number of value columns parsed from each node row: 3 for
                    ' displacement and 10 for stress.
                    j = 3
                Else                      '応力
                    j = 10
                End If
                Do
                    S1 = Fs17.ReadLine()
                Loop Until S1 = "＜変位データ＞" Or S1 Is Nothing
                If S1 Is Nothing Then Exit Do 'ファイルの終わり

                '*****  変位データ, 応力データの読み込み
                If KvalueG > 3 Then
                    ' Stress follows the displacement block, so this skips its heading line and
                    ' all Npoint displacement rows before searching for the stress marker.
                    S1 = Fs17.ReadLine()
                    For j2 = 1 To Npoint
                        S1 = Fs17.ReadLine()
                    Next j2
                    Do
                        S1 = Fs17.ReadLine()
                    Loop Until S1 = "＜応力データ＞" Or S1 Is Nothing
                    If S1 Is Nothing Then Exit Do 'ファイルの終わり
                End If

                '*****  変位・応力応答計算データの読み込み
                S1 = Fs17.ReadLine()
                For i = 1 To Npoint
                    S1 = Fs17.ReadLine()
                    CsvData = S1.Split(",")
                    For j2 = 1 To j
                        ArrayX(j2) = CSng(CsvData(j2 + 1))
                    Next j2
                    ' ArrayX2 is indexed by node number. Button1 keeps each KPgraph entry between
                    ' 1 and Npoint, so the lookup below stays in bounds.
                    ArrayX2(i) = ArrayX(ID)
                Next i

                '*****  対象節点の応答値
                If KAnal = 0 Then
                    S1 = Str(TimeNew)
                Else
                    S1 = Str(AngleN)
                End If
                For j = 1 To NPgraph
                    ArrayY(j) = ArrayX2(KPgraph(j))
                    S1 = S1 + ",  " + Str(ArrayY(j))
                Next j

                Fs23.WriteLine(S1)
                iRowXY = iRowXY + 1

                '*****  プログレスバー
                ProgressBar1.Value = 100 * iRowXY / NXmax
                ' Keeps the form responsive during the scan. The buttons were disabled above so
                ' that this cannot re-enter the handlers.
                Application.DoEvents()

            Loop

            '*****  全ての計算終了
            Fs23.WriteLine("END")
        Finally
            ' Runs even if a row fails to parse, so both files are released and the buttons come
            ' back.
            Fs17.Close()
            Fs23.Close()
            Button1.Enabled = True : Button2.Enabled = True
        End Try

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim i, j As Integer

        '*****  設定値の取得
        For i = 1 To NPgraph
            ' Grid row i - 1, column 1 holds the node for slot i. Val returns 0 for text that is
            ' not numeric, and the range check rejects that.
            KPgraph(i) = Val(Dtx.Rows(i - 1)(1))
            If KPgraph(i) < 1 Or KPgraph(i) > Npoint Then
                MsgBox("節点番号が間違っています！", MsgBoxStyle.OkOnly, "入力エラー")
                Exit Sub
            End If
        Next i

        '*****  節点番号の重複
        For j = 1 To NPgraph - 1
            For i = j + 1 To NPgraph
                If KPgraph(i) = KPgraph(j) Then
                    MsgBox("節点番号が重複しています！", MsgBoxStyle.OkOnly, "入力エラー")
                    Exit Sub
                End If
            Next i
        Next j

        '*****　計算・ファイル作成
        GDataMake2U()
        MsgBox("グラフデータをファイル出力しました。", MsgBoxStyle.OkOnly, "計算終了")
        Me.Close()

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim FEM3VRPos7Dlg As FEM3VRPos7
        '*****  前画面に戻る
        FEM3VRPos7Dlg = New FEM3VRPos7
        FEM3VRPos7Dlg.Show()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Replaced by the table built in Load and read back by Button1, so edits made in the grid
    ''' reach KPgraph.
    ''' </summary>
    Dim Dtx As New DataTable()

    Private Sub FEM3VRPos8_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim dt As New DataTable()
        ProgressBar1.Visible = False

        'DataTableの容量予約
        dt.MinimumCapacity = NPgraph

        'DataTableの項目（列）を定義
        dt.Columns.Add("No.", GetType(String))
        dt.Columns.Add("節点番号", GetType(String))

        'DataTableへの行の追加
        Dim i As Integer
        For i = 1 To NPgraph
            Dim dr As DataRow = dt.NewRow()
            ' Str gives positive numbers a leading space, which Val ignores when Button1 reads the
            ' value back.
            dr(0) = Str(i)
            dr(1) = Str(KPgraph(i))
            dt.Rows.Add(dr)
        Next

        'DataGridのDataSourceにdtを指定
        Dtx = dt
        Me.DataGrid1.DataSource = Dtx

    End Sub


End Class
