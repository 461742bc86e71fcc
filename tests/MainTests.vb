''' <summary>開始フォーム、データファイルの読込み、結果ファイルの確認、端数処理の規則</summary>
Public Class MainTests
    <Fact>
    Public Sub PostButtonsOpenPostWithTheirTitle()
        Dim names() As String = {"等高線図の作成", "変位図の作成", "グラフデータの作成", "アニメーションの設定",
                                 "一般応答変位の周波数分析の設定", "解析結果の端数処理", "解析結果の主要値表示"}
        Dim main As New FEM3VRMain
        main.Show()
        main.TextBox1.Text = Path.Combine(Examples, "beam-time.dat")
        For k = 1 To 7
            Dim b As Button = main.Controls("Button" & (k + 2))
            b.PerformClick()
            ' Last() takes the form opened by this click, since each one is closed before the next
            ' click.
            Dim post As FEM3VRPost = Application.OpenForms.OfType(Of FEM3VRPost).Last()
            Assert.Equal(k, KindPost)
            Assert.Equal(names(k - 1), post.Label1.Text)
            Assert.Equal(Path.Combine(Examples, "beam-time.rep"), post.TextBox2.Text)
            post.Close()
        Next
        main.Close()
    End Sub

    <Fact>
    Public Sub CalcButtonRefusesAMissingStructureFileByName()
        ' The input names a missing none.dat, which must be reported with its path resolved in the
        ' input's folder.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "fem3vr-main")
        Directory.CreateDirectory(dir)
        Dim f As String = Path.Combine(dir, "nostruct.dat")
        File.WriteAllText(f, File.ReadAllText(Path.Combine(Examples, "beam-time.dat")).Replace("beam-struct.dat", "none.dat"))
        ' Comparing the count of calculation forms before and after shows that no FEM3VRCal3 stays
        ' open after the refused run.
        Dim ncal As Integer = Application.OpenForms.OfType(Of FEM3VRCal3).Count()
        Dim main As New FEM3VRMain
        main.Show()
        main.TextBox1.Text = f
        ' Answerer collects message boxes as title|text while this block runs.
        Using a As New Answerer
            main.Button2.PerformClick()
            main.Close()
            Assert.Equal(1, a.Messages.Count)
            Assert.StartsWith("ファイルエラー|構造データファイルを読み込めません！" & Cr & Path.Combine(dir, "none.dat"), a.Messages(0))
        End Using
        Assert.Equal(ncal, Application.OpenForms.OfType(Of FEM3VRCal3).Count())
    End Sub

    <Fact>
    Public Sub LoadersReadTheExampleFiles()
        DfileInputU(Path.Combine(Examples, "beam-freq.dat"))
        Assert.Equal("片持ち梁の基部加振（周波数応答）", Title)
        Assert.Equal(Path.Combine(Examples, "beam-struct.dat"), Fstruct)
        ' DirOpen keeps a trailing separator.
        Assert.Equal(Examples & Path.DirectorySeparatorChar, DirOpen)
        Assert.Equal(1, KAnal)
        Assert.Equal(8, NLvib)
        Assert.Equal(9.8!, DataFreq(8, 1))
        Assert.Equal(2.05E+11!, DataMat(1, 1))
        Dfile2InputU(Fstruct)
        Assert.Equal(56, Npoint)
        Assert.Equal(4, Nelem)
        Assert.Equal(1.0!, Xdata(56))
        Assert.Equal(56, NNelem(4, 7))
    End Sub

    <Fact>
    Public Sub LoaderThrowsOnAMissingSection()
        Dim f As String = Path.GetTempFileName()
        ' Renaming one section heading makes the reader fail. The second file declares 2 nodes but
        ' has only 1 row.
        File.WriteAllText(f, File.ReadAllText(Path.Combine(Examples, "beam-time.dat")).Replace("＜減衰データ＞", "＜減衰＞"))
        Assert.ThrowsAny(Of Exception)(Sub() DfileInputU(f))
        File.WriteAllText(f, "＜＜3D構造データ＞＞" & vbLf & "t" & vbLf & "要素の種類,0" & vbLf & "＜節点データ＞" & vbLf & "節点数,2" & vbLf & "h" & vbLf & "1, 0, 0, 0")
        Assert.ThrowsAny(Of Exception)(Sub() Dfile2InputU(f))
    End Sub

    <Fact>
    Public Sub ResultFileCheckNeedsStepsAndMaxima()
        Dim f As String = Path.GetTempFileName()
        Dim head As String = "＜＜ＭＫ型3D振動応答解析の結果＞＞" & vbLf & "t" & vbLf
        ' The block holds one step: a header with step 1 and time .5, no force, one displacement
        ' row (X, Y, Z = 1, 2, 3) and one stress row of 10 values.
        Dim blk As String = "-----" & vbLf & "＜時間メッシュ番号、時間＞, 1, .5" & vbLf & "＜振動外力データ＞" & vbLf & "  なし" & vbLf &
            "＜変位データ＞" & vbLf & "h" & vbLf & " .5,  1,  1,  2,  3" & vbLf & "＜応力データ＞" & vbLf & "h" & vbLf &
            " .5,  1,  1,  2,  3,  4,  5,  6,  7,  8,  9,  10" & vbLf
        Dim ki As Integer
        ' Npoint and Tdisp are sized first for the one node the file holds.
        Npoint = 1
        ReDim Tdisp(1, 3)
        File.WriteAllText(f, head & blk)
        ' With -1 the call counts steps, and a file without the ＜最大値データ＞ table counts as 0.
        CfileInputU(f, ki, -1)
        Assert.Equal(0, ki)
        ' Two blocks, steps 0 and 1, followed by the maximum table, count as 2 steps.
        File.WriteAllText(f, head & blk.Replace(" 1, .5", " 0, 0") & blk & "＜最大値データ＞" & vbLf)
        CfileInputU(f, ki, -1)
        Assert.Equal(2, ki)
        ' A step number reads that block, so ki = 1 and TimeNew, Tdisp and Tstress are filled; the
        ' missing step 2 gives 0.
        CfileInputU(f, ki, 1)
        Assert.Equal(1, ki)
        Assert.Equal(0.5!, TimeNew)
        Assert.Equal(3.0!, Tdisp(1, 3))
        Assert.Equal(10.0!, Tstress(1, 10))
        CfileInputU(f, ki, 2)
        Assert.Equal(0, ki)
    End Sub

    <Fact>
    Public Sub RoundingRules()
        ' RoundPrep or RoundPrep2 sets kind and nb, which RoundTreat then applies, so each case
        ' calls them in that order.
        Dim kind, nb As Integer
        Dim v As Single
        '群の最大値 0 は端数処理なし
        RoundPrep(kind, nb, 0)
        v = 1.23456!
        RoundTreat(kind, nb, v)
        Assert.Equal(1.23456!, v)
        '最大値 2.5 の 10^-6 倍：小数6桁
        RoundPrep(kind, nb, 2.5E-06!)
        v = 0.123456789!
        RoundTreat(kind, nb, v)
        Assert.Equal(0.123457!, v)
        '最大値 2.5E+8 の 10^-6 倍：100 の倍数
        RoundPrep(kind, nb, 250.0!)
        v = 123456789.0!
        RoundTreat(kind, nb, v)
        Assert.Equal(123456800.0!, v)
        '時間刻み 0.0025 は小数4桁を保つ
        RoundPrep2(kind, nb, 0.0025!)
        v = 3 * 0.0025!
        RoundTreat(kind, nb, v)
        ' The value is compared through Str, so the check is on the printed digits.
        Assert.Equal(" .0075", Str(v))
    End Sub

    <Fact>
    Public Sub FileNameKeepsFolderAndDropsOnlyTheExtension()
        Dim s As String = ""
        ' The dot in the folder a.b is not taken as an extension, and a name without an extension
        ' comes back unchanged.
        FileName("/a.b/beam.dat", s)
        Assert.Equal("/a.b/beam", s)
        FileName("C:\a.b\beam", s)
        Assert.Equal("C:\a.b\beam", s)
    End Sub
End Class
