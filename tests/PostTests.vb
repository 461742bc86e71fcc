''' <summary>後処理（KindPost 3、6、7 と FEM3VRPost の読込み）を例題の計算結果で確かめる</summary>
<Collection("例題の計算結果")>
Public Class PostTests
    ''' <summary>
    ''' Shared fixture passed in by xUnit: the temporary folder and the .dat/.rep paths of each
    ''' example, computed once for the whole collection.
    ''' </summary>
    Private ReadOnly fx As ExampleResults

    ''' <summary>
    ''' xUnit hands every class in the "例題の計算結果" collection the same ExampleResults instance, so the
    ''' tests read .rep files that were computed once and do not recompute them.
    ''' </summary>
    Public Sub New(f As ExampleResults)
        fx = f
    End Sub

    ''' <summary>主フォームに入力データを入れて後処理のボタン（Button3～9）を押し、開いた FEM3VRPost を返す</summary>
    Private Function OpenPost(n As String, button As Integer) As FEM3VRPost
        Dim m As New FEM3VRMain
        m.Show()
        Fm = "" : Fy = ""
        m.TextBox1.Text = fx.Dat(n)
        ' The control is looked up by the name "Button" & number, so the number must name a button
        ' that exists on the main form, or the CType fails.
        CType(m.Controls("Button" & button), Button).PerformClick()
        ' Closing the main form leaves the post form it opened still open, and Opened then finds
        ' it in OpenForms.
        m.Close()
        Return Opened(Of FEM3VRPost)()
    End Function

    Private Shared Function Opened(Of T As Form)() As T
        ' Last() takes the most recently opened form of type T, because earlier steps can leave
        ' forms of the same type open; it throws if none is open.
        Return Application.OpenForms.OfType(Of T)().Last()
    End Function

    Private Shared Function Nums(s As String) As Single()
        ' Turns one comma-separated line into Singles, e.g. "0.002, 55, 1.5" gives {0.002, 55,
        ' 1.5}.
        Return Array.ConvertAll(s.Split(","), Function(x) CSng(x))
    End Function

    ''' <summary>.rep の出力ステップごとに、見出しの時間（角度）と節点 node の変位3個・応力10個</summary>
    Private Shared Function NodeRows(r As String(), node As Integer) As List(Of List(Of Single))
        ' Row layout: index 0 is the heading value, indexes 1 to 3 are δX, δY and δZ, and the
        ' stresses start at index 4, so σx is index 4 and δZ is index 3.
        Dim rows As New List(Of List(Of Single))
        For i = 0 To r.Length - 1
            ' Either heading form starts a new row, and its third comma field becomes the row's
            ' first value.
            If r(i).StartsWith("＜時間メッシュ番号") Or r(i).StartsWith("＜周期内メッシュ番号") Then
                rows.Add(New List(Of Single) From {CSng(r(i).Split(",")(2))})
            ElseIf r(i) = "＜変位データ＞" Or r(i) = "＜応力データ＞" Then
                ' r(i + 1) is the column-title line, so node k sits at r(i + 1 + k); node 55 is
                ' therefore r(i + 56). Skip(2) drops the time and node-number columns.
                rows(rows.Count - 1).AddRange(Nums(r(i + 1 + node)).Skip(2))
            End If
        Next
        Return rows
    End Function

    <Fact>
    Public Sub GraphOfOneNodeHasARowPerStep()
        '出力間隔の外にある最終ステップも1行（beam-time は商 29.999998、beam-time11 は 60/11 で進捗バーも 100 を超えない）
        For Each n In fx.Names
            Dim r As String() = File.ReadAllLines(fx.Rep(n))
            Dim g As String = Path.Combine(fx.Dir, n & "-1.txt")
            KindGraph = 1
            Dim p As FEM3VRPost = OpenPost(n, 5)
            p.Button1.PerformClick()
            Dim p7 As FEM3VRPos7 = Opened(Of FEM3VRPos7)()
            p7.TextBox1.Text = "55"
            p7.TextBox2.Text = g
            ' The finishing message box is modal, so the Answerer must be alive during the click;
            ' its timer records the message and presses OK.
            Using a As New Answerer
                p7.Button1.PerformClick()
                Assert.Equal({"計算終了|グラフデータをファイル出力しました。"}, a.Messages)
            End Using
            Dim w As String() = File.ReadAllLines(g)
            Assert.Equal({"＜＜3D振動応答解析結果のグラフデータ＞＞", r(1), "［入力データファイル］," & fx.Dat(n), "［解析結果ファイル］," & fx.Rep(n), "節点番号, 55"}, w.Take(5))
            Dim rows = NodeRows(r, 55)
            ' Five header lines, one heading line, one line per step starting at index 6, then
            ' END; for example, 7 steps give 14 lines.
            Assert.Equal(rows.Count + 7, w.Length)
            For i = 0 To rows.Count - 1
                Assert.Equal(rows(i), Nums(w(i + 6)))
            Next
            Assert.Equal("END", w.Last())
        Next
    End Sub

    <Fact>
    Public Sub GraphOfManyNodesHasTheVariableOfEachNode()
        '一般応答は応力（σx）、周波数応答は変位（δZ）の節点1、30、55
        For Each c In {("beam-time", "RadioButton6", "σx", 4), ("beam-freq", "RadioButton5", "δZ", 3)}
            Dim r As String() = File.ReadAllLines(fx.Rep(c.Item1))
            Dim g As String = Path.Combine(fx.Dir, c.Item1 & "-2.txt")
            KindGraph = 2 : KvalueG = 1 : NPgraph = 1
            Dim p As FEM3VRPost = OpenPost(c.Item1, 5)
            p.Button1.PerformClick()
            Dim p7 As FEM3VRPos7 = Opened(Of FEM3VRPos7)()
            ' Find searches nested containers (second argument True), so the button is found even
            ' if it sits inside a group box.
            CType(p7.Controls.Find(c.Item2, True)(0), RadioButton).Checked = True
            ' Here "3" is the number of nodes, which the header echoes as "節点の数, 3". It is not a
            ' node number.
            p7.TextBox1.Text = "3"
            p7.TextBox2.Text = g
            p7.Button1.PerformClick()
            Dim p8 As FEM3VRPos8 = Opened(Of FEM3VRPos8)()
            ' The data source is late-bound as Object. Node numbers go in column 1 of the first
            ' three grid rows; Str(1) gives " 1" with a leading space.
            Dim t As Object = p8.DataGrid1.DataSource
            Dim nodes As Integer() = {1, 30, 55}
            For i = 0 To 2
                t.Rows(i)(1) = Str(nodes(i))
            Next
            Using a As New Answerer
                p8.Button1.PerformClick()
                Assert.Equal({"計算終了|グラフデータをファイル出力しました。"}, a.Messages)
            End Using
            Dim w As String() = File.ReadAllLines(g)
            Assert.Equal({"＜＜3D振動応答解析結果のグラフデータ２＞＞", r(1), "［入力ﾃﾞｰﾀﾌｧｲﾙ］," & fx.Dat(c.Item1), "［解析結果ﾌｧｲﾙ］," & fx.Rep(c.Item1),
                          "節点の数, 3", "対象変数," & c.Item3, If(KAnal = 0, "時間", "角度") & ",節点1,節点30,節点55"}, w.Take(7))
            ' Every node has the same step headings, so the step value of each output line is
            ' taken from node 1's rows.
            Dim rows = Array.ConvertAll(nodes, Function(k) NodeRows(r, k))
            ' Seven header lines, one line per step, and END give Count + 8.
            Assert.Equal(rows(0).Count + 8, w.Length)
            For i = 0 To rows(0).Count - 1
                Assert.Equal({rows(0)(i)(0), rows(0)(i)(c.Item4), rows(1)(i)(c.Item4), rows(2)(i)(c.Item4)}, Nums(w(i + 7)))
            Next
        Next
    End Sub

    <Fact>
    Public Sub GraphRefusesWrongNodeNumbers()
        KindGraph = 1
        Dim p As FEM3VRPost = OpenPost("beam-time", 5)
        p.Button1.PerformClick()
        Dim p7 As FEM3VRPos7 = Opened(Of FEM3VRPos7)()
        Using a As New Answerer
            p7.TextBox1.Text = "57"
            p7.Button1.PerformClick()
            ' After the refused 57, the same dialog switches to radio button 2 with 2 nodes, and
            ' this opens the FEM3VRPos8 grid.
            p7.RadioButton2.Checked = True
            p7.TextBox1.Text = "2"
            p7.Button1.PerformClick()
            Dim p8 As FEM3VRPos8 = Opened(Of FEM3VRPos8)()
            Dim t As Object = p8.DataGrid1.DataSource
            ' Node 0 is refused first. Then both rows are set to 7, which must give the duplicate
            ' message. The three messages are checked in this order.
            t.Rows(0)(1) = "0"
            p8.Button1.PerformClick()
            t.Rows(0)(1) = "7"
            t.Rows(1)(1) = "7"
            p8.Button1.PerformClick()
            ' The grid form is closed before the assertion so that it does not stay in OpenForms
            ' for later tests.
            p8.Close()
            Assert.Equal({"入力エラー|節点番号が間違っています！", "入力エラー|節点番号が間違っています！", "入力エラー|節点番号が重複しています！"}, a.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub RoundingRoundsValuesAndKeepsLines()
        For Each n In fx.Names
            Dim r As String() = File.ReadAllLines(fx.Rep(n))
            Dim o As String = Path.Combine(fx.Dir, n & "-r.rep")
            Dim p As FEM3VRPost = OpenPost(n, 8)
            ' FileName answers the save dialog, so the rounded copy is written to o.
            Using a As New Answerer With {.FileName = o}
                p.Button1.PerformClick()
                Assert.Equal("ファイル出力理完了|端数処理した解析結果のファイル出力が終了しました。", a.Messages.Last())
            End Using
            Dim w As String() = File.ReadAllLines(o)
            ' Rounding may change values but never adds or removes lines.
            Assert.Equal(r.Length, w.Length)
            '丸めの単位：最大値表の群（外力、変位、応力）の絶対値最大の 10^-6 倍の桁。一般応答のステップの外力は丸めない
            Dim m As Integer = Array.IndexOf(r, "＜最大値データ＞")
            Dim vmax(3), u(3) As Double
            For i = m + 3 To r.Length - 2
                Dim k As Integer = Group(r(i))
                vmax(k) = Math.Max(vmax(k), Math.Abs(CDbl(r(i).Split(",")(1))))
            Next
            For k = 1 To 3
                ' Example: vmax 2.655E-4 gives log10(2.655E-10) ≈ -9.58, floor -10, so u = 1E-10.
                ' A group whose maximum is 0 keeps u = 0.
                If vmax(k) > 0 Then u(k) = 10.0 ^ Math.Floor(Math.Log10(vmax(k) * 0.000001))
            Next
            ' In the step section the block headings set gr; after the maxima heading each line's
            ' first character decides it.
            Dim gr, changed As Integer
            For i = 0 To r.Length - 1
                If r(i) = "＜振動外力データ＞" Then gr = 1
                If r(i) = "＜変位データ＞" Then gr = 2
                If r(i) = "＜応力データ＞" Then gr = 3
                If i > m Then gr = Group(r(i))
                ' Identical lines are skipped, and changed counts only the lines that differ.
                If r(i) = w(i) Then Continue For
                changed += 1
                Dim a As String() = r(i).Split(","), b As String() = w(i).Split(",")
                Assert.Equal(a.Length, b.Length)
                For k = 0 To a.Length - 1
                    If a(k).Trim() = b(k).Trim() Then Continue For
                    ' When uu is 0, x becomes infinite or NaN, so the assertion fails for any
                    ' field that differs; such force fields must stay textually unchanged apart
                    ' from spaces.
                    Dim uu As Double = If(gr = 1 And KAnal = 0 And i < m, 0, u(gr))
                    Dim x As Double = CDbl(b(k)) / uu
                    ' The new value must be a whole multiple of uu (within 0.01 of a unit) and
                    ' within 0.501 units of the old value. With uu = 1E-10, for example, it may
                    ' move by at most about 5E-11.
                    Assert.True(Math.Abs(CDbl(b(k)) - CDbl(a(k))) <= uu * 0.501 And Math.Abs(x - Math.Round(x)) < 0.01, r(i) & " → " & w(i))
                Next
            Next
            ' At least one line must actually have been rounded, or the check above would pass
            ' trivially.
            Assert.True(changed > 0)
        Next
    End Sub

    ''' <summary>最大値表の行の群（1:外力 2:変位 3:応力）</summary>
    Private Shared Function Group(s As String) As Integer
        ' Only the first character decides the group; anything not starting with Ｆ or δ counts as
        ' stress.
        Return If(s.StartsWith("Ｆ"), 1, If(s.StartsWith("δ"), 2, 3))
    End Function

    <Fact>
    Public Sub KeyValuesShowTheMaximaTable()
        For Each n In {"beam-time", "beam-freq"}
            Dim r As String() = File.ReadAllLines(fx.Rep(n))
            Dim m As Integer = Array.IndexOf(r, "＜最大値データ＞")
            ' String.Join takes r.Length - 1 - m lines starting at the heading, so it covers lines
            ' m to r.Length - 2 and leaves out the final line. A trailing Cr follows.
            Dim res As String = r(1) & Cr & String.Join(Cr, r, m, r.Length - 1 - m) & Cr
            Dim p As FEM3VRPost = OpenPost(n, 9)
            Using a As New Answerer
                p.Button1.PerformClick()
                ' The Answerer presses Yes, so the table is then copied and the clipboard must
                ' hold exactly res.
                Assert.Equal({"解析結果の主要値表示|" & res & Cr & Cr & "クリップボードにコピーしますか？"}, a.Messages)
            End Using
            Assert.Equal(res, Clipboard.GetText())
        Next
    End Sub

    <Fact>
    Public Sub LoadTakesFilesFromDialogsAndRemembersThem()
        '読込みに成功すると名前が一時ファイルに残り、次の FEM3VRPost が TmpFileIn で表示する
        KindGraph = 1
        Dim p As FEM3VRPost = OpenPost("beam-freq", 5)
        p.Button1.PerformClick()
        ' Only the graph dialog is closed; the first post form stays open.
        Opened(Of FEM3VRPos7)().Close()
        Fm = "" : Fy = "" : KindPost = 3
        p = New FEM3VRPost
        p.Show()
        Assert.Equal({fx.Dat("beam-freq"), fx.Rep("beam-freq")}, {p.TextBox1.Text, p.TextBox2.Text})
        ' Choosing the input file also sets the result box to the .rep of the same name. The
        ' Answerer reads FileName at every tick, so changing it mid-block answers the next dialog.
        Using a As New Answerer With {.FileName = fx.Dat("beam-time")}
            p.Button3.PerformClick()
            Assert.Equal({fx.Dat("beam-time"), fx.Rep("beam-time")}, {p.TextBox1.Text, p.TextBox2.Text})
            a.FileName = fx.Rep("beam-time11")
            p.Button4.PerformClick()
            Assert.Equal(fx.Rep("beam-time11"), p.TextBox2.Text)
        End Using
        ' This loads beam-time.dat together with beam-time11.rep, so Title must come from the
        ' input file and the result path from the second box.
        p.Button1.PerformClick()
        Opened(Of FEM3VRPos7)().Close()
        '構造データの Title ではなく入力データの Title
        Assert.Equal({"片持ち梁の先端衝撃荷重（一般応答）", fx.Rep("beam-time11")}, {Title, Fy})
    End Sub

    <Fact>
    Public Sub LoadRefusesWrongFiles()
        ' Only the first 20 lines of a real result file are kept, so the result file exists but
        ' holds no step data.
        Dim empty As String = Path.Combine(fx.Dir, "empty.rep")
        File.WriteAllLines(empty, File.ReadAllLines(fx.Rep("beam-freq")).Take(20))
        Dim p As FEM3VRPost = OpenPost("beam-freq", 7)
        Using a As New Answerer
            ' Each pair fails at a different check, and the messages must come in this order; the
            ' last pair is valid but refused by this post kind.
            For Each s In {"none.dat|beam-freq.rep", "beam-freq.dat|none.rep", "beam-freq.dat|empty.rep", "beam-freq.dat|beam-freq.rep"}
                Dim f As String() = s.Split("|"c)
                p.TextBox1.Text = Path.Combine(fx.Dir, f(0))
                p.TextBox2.Text = Path.Combine(fx.Dir, f(1))
                p.Button1.PerformClick()
            Next
            Assert.Equal({"オープンエラー|入力データファイルが開けません！", "オープンエラー|結果データファイルが開けません！",
                          "ファイルエラー|計算結果ファイルにデータがありません！", "ファイルエラー|周波数応答のフーリエ変換には対応していません！"}, a.Messages)
        End Using
        ' No refusal closes the post form.
        Assert.True(p.Visible)
        p.Close()
    End Sub

    <Fact>
    Public Sub FrequencyAnalysisFindsTheFrequencyOfASine()
        '節点55の δZ を振幅 0.001、振動数 5/0.031 Hz（0.001 s 間隔の31時刻で第5成分）の正弦波に置き換えた .rep
        Dim sine As String = Path.Combine(fx.Dir, "sine.rep")
        Dim g As String = Path.Combine(fx.Dir, "freq.txt")
        Dim r As String() = File.ReadAllLines(fx.Rep("beam-time"))
        For i = 0 To r.Length - 1
            If r(i) = "＜変位データ＞" Then
                ' r(i + 1 + 55) is node 55's displacement line; field 0 is the time and field 4 is
                ' δZ.
                Dim d As String() = r(i + 56).Split(","c)
                ' Str writes a leading space for positive values, which CDbl and the reader must
                ' accept.
                d(4) = Str(0.001 * Math.Sin(2 * Math.PI * 5 / 0.031 * CDbl(d(0))))
                r(i + 56) = String.Join(",", d)
            End If
        Next
        File.WriteAllLines(sine, r)
        Dim p As FEM3VRPost = OpenPost("beam-time", 7)
        p.TextBox2.Text = sine
        p.Button1.PerformClick()
        Dim pf As FEM3VRPosF = Opened(Of FEM3VRPosF)()
        pf.TextBox2.Text = g
        Using a As New Answerer
            ' An invalid node number is refused first, and the same dialog then accepts node 55.
            pf.TextBox1.Text = "57"
            pf.Button1.PerformClick()
            pf.TextBox1.Text = "55"
            pf.Button1.PerformClick()
            Assert.Equal({"入力エラー|節点番号が間違っています！", "計算終了|周波数分析データをファイル出力しました。"}, a.Messages)
        End Using
        Dim w As String() = File.ReadAllLines(g)
        Assert.Equal({"節点番号, 55", "変位の方向,δZ"}, w.Skip(4).Take(2))
        ' The file has 7 header lines, 16 data lines and one closing line.
        Assert.Equal(7 + 16 + 1, w.Length)
        ' Sorting by the amplitude column puts the peak last. 5 / 0.031 ≈ 161.29 is checked to 2
        ' decimals and 0.001 to 6.
        Dim peak As Single() = w.Skip(7).Take(16).Select(Function(x) Nums(x)).OrderBy(Function(x) x(1)).Last()
        Assert.Equal(5 / 0.031, peak(0), 2)
        Assert.Equal(0.001, peak(1), 6)
    End Sub
End Class
