'等高線図・変位図（FEM3VRPos1）：主画面と同じく FEM3VRPost から開き、ステップを選んで作画する
Public Class Pos1Tests

    '例題の .rep（入力ファイル .dat と対）
    Private Shared Function RepFiles() As String()
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(d, "examples"))
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Directory.GetFiles(Path.Combine(d, "examples"), "*.rep")
    End Function

    'FEM3VRPost の「開始」で開いた FEM3VRPos1
    Private Shared Function OpenPos1(ByVal rep As String, ByVal kind As Integer) As FEM3VRPos1
        KindPost = kind
        KindBatch = 1
        Fm = Path.ChangeExtension(rep, ".dat")
        Fy = rep
        Dim post As New FEM3VRPost
        post.Show()
        post.TextBox1.Text = Fm
        post.TextBox2.Text = Fy
        post.Button1.PerformClick()
        For Each f As Form In Application.OpenForms
            If TypeOf f Is FEM3VRPos1 Then Return f
        Next
        Return Nothing
    End Function

    '結果ファイルのステップ kstep のブロック marker（＜変位データ＞、＜応力データ＞）の節点値（列 1～）
    Private Shared Function StepValues(ByVal rep As String, ByVal kstep As Integer, ByVal marker As String) As Single(,)
        Dim head As String = IIf(KAnal = 0, "＜時間メッシュ番号、時間＞", "＜周期内メッシュ番号、角度、周期内時間＞")
        Dim lines() As String = File.ReadAllLines(rep)
        Dim i As Integer = 0
        Do Until lines(i).Split(",")(0) = head AndAlso CInt(lines(i).Split(",")(1)) = kstep
            i += 1
        Loop
        Do Until lines(i) = marker
            i += 1
        Loop
        Dim s() As String = lines(i + 2).Split(",")
        Dim v(Npoint, s.Length - 2) As Single
        For np As Integer = 1 To Npoint
            s = lines(i + 1 + np).Split(",")
            For k As Integer = 1 To s.Length - 2
                v(np, k) = CSng(s(k + 1))
            Next
        Next
        Return v
    End Function

    '描いた画素の数（白以外、色付き）
    Private Shared Sub PixelCount(ByVal pic As PictureBox, ByRef ink As Integer, ByRef colored As Integer)
        Dim bm As Bitmap = pic.Image
        ink = 0 : colored = 0
        For x As Integer = 0 To bm.Width - 1 Step 2
            For y As Integer = 0 To bm.Height - 1 Step 2
                Dim c As Color = bm.GetPixel(x, y)
                If c.R < 250 Or c.G < 250 Or c.B < 250 Then ink += 1
                If Math.Abs(CInt(c.R) - c.B) > 60 Or Math.Abs(CInt(c.G) - c.B) > 60 Then colored += 1
            Next
        Next
    End Sub

    <Fact>
    Public Sub ContourPlotDrawsChosenStepAndVariable()
        For Each rep As String In RepFiles()
            Dim fm1 As FEM3VRPos1 = OpenPos1(rep, 1)
            Assert.NotNull(fm1)
            fm1.ComboBox1.SelectedIndex = 1
            fm1.ComboBox2.SelectedIndex = 3      'σx
            fm1.Button1.PerformClick()
            Dim v(,) As Single = StepValues(rep, Kstep, "＜応力データ＞")
            Dim vmax As Single = v(1, 1)
            For np As Integer = 2 To Npoint
                If v(np, 1) > vmax Then vmax = v(np, 1)
            Next
            Assert.Contains("最大値" & Str(vmax) & "（", fm1.Label5.Text)
            Dim ink, colored As Integer
            PixelCount(fm1.PictureBox1, ink, colored)
            Assert.True(colored > 500, rep & " 色分けの画素 " & colored)
            fm1.Button2.PerformClick()
        Next
    End Sub

    <Fact>
    Public Sub DisplacementPlotDrawsDisplacedMesh()
        For Each rep As String In RepFiles()
            Dim fm1 As FEM3VRPos1 = OpenPos1(rep, 2)
            Assert.NotNull(fm1)
            fm1.ComboBox1.SelectedIndex = 1
            fm1.TextBox1.Text = "50"
            fm1.Button1.PerformClick()
            Dim v(,) As Single = StepValues(rep, Kstep, "＜変位データ＞")
            For np As Integer = 1 To Npoint
                Assert.InRange(Xnew(np) - Xdata(np) - 50 * v(np, 1), -0.00001! * Rlenmax, 0.00001! * Rlenmax)
                Assert.InRange(Znew(np) - Zdata(np) - 50 * v(np, 3), -0.00001! * Rlenmax, 0.00001! * Rlenmax)
            Next
            Dim ink, colored As Integer
            PixelCount(fm1.PictureBox1, ink, colored)
            Assert.True(ink > 500, rep & " 描画の画素 " & ink)
            fm1.Button2.PerformClick()
        Next
    End Sub

    '色帯：最小値は1、最大値は最後、間の値はその位置の帯、幅0は1
    <Fact>
    Public Sub BandNumberOfValue()
        Assert.Equal(1, FEM3VRPos1.BandNo(-2.0!, -2.0!, 8.0!, 10))
        Assert.Equal(10, FEM3VRPos1.BandNo(8.0!, -2.0!, 8.0!, 10))
        Assert.Equal(4, FEM3VRPos1.BandNo(1.5!, -2.0!, 8.0!, 10))
        Assert.Equal(1, FEM3VRPos1.BandNo(3.0!, 3.0!, 3.0!, 10))
    End Sub
End Class
