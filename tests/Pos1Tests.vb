'等高線図・変位図（FEM3VRPos1）：主画面と同じく FEM3VRPost から開き、ステップを選んで作画する
<Collection("例題の計算結果")>
Public Class Pos1Tests

    ''' <summary>
    ''' This is the collection's shared fixture; fx.Dat gives the paths of example inputs whose
    ''' results it provides.
    ''' </summary>
    Private ReadOnly fx As ExampleResults

    Public Sub New(f As ExampleResults)
        fx = f
    End Sub

    '主画面の post ボタン（KindPost kind）から FEM3VRPost の「開始」で開いた FEM3VRPos1
    Private Shared Function OpenPos1(ByVal dat As String, ByVal kind As Integer) As FEM3VRPos1
        ' The form is reached the way a user reaches it: set the input, click the post button,
        ' close the start form, then press 開始 on the post form.
        Dim main As New FEM3VRMain
        main.Show()
        main.TextBox1.Text = dat
        CType(main.Controls("Button" & (kind + 2)), Button).PerformClick()
        main.Close()
        Dim post As FEM3VRPost = Application.OpenForms.OfType(Of FEM3VRPost).Last()
        post.Button1.PerformClick()
        Return Application.OpenForms.OfType(Of FEM3VRPos1).Last()
    End Function

    '結果ファイルのステップ kstep のブロック marker（＜変位データ＞、＜応力データ＞）の節点値（列 1～）
    Private Shared Function StepValues(ByVal rep As String, ByVal kstep As Integer, ByVal marker As String) As Single(,)
        ' KAnal is the shared value left by loading the data, and it chooses the step header of
        ' that analysis.
        Dim head As String = IIf(KAnal = 0, "＜時間メッシュ番号、時間＞", "＜周期内メッシュ番号、角度、周期内時間＞")
        Dim lines() As String = File.ReadAllLines(rep)
        Dim i As Integer = 0
        ' The search finds the header whose column 1 equals kstep, then the next marker after it.
        Do Until lines(i).Split(",")(0) = head AndAlso CInt(lines(i).Split(",")(1)) = kstep
            i += 1
        Loop
        Do Until lines(i) = marker
            i += 1
        Loop
        ' The first node row sets the column count, and value k comes from text column k+1, after
        ' the first two columns.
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
        ' Every second pixel in each direction is sampled. Ink is any channel below 250, while
        ' colored needs red or green to differ from blue by more than 60, so gray and black lines
        ' count only as ink.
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
        For Each dat As String In {fx.Dat("beam-time"), fx.Dat("beam-freq")}
            Dim rep As String = Path.ChangeExtension(dat, ".rep")
            Dim fm1 As FEM3VRPos1 = OpenPos1(dat, 1)
            '初めは結果ファイルの最後のステップ
            Dim last As String = File.ReadAllLines(rep).Last(Function(x) x.StartsWith("＜時間メッシュ番号") Or x.StartsWith("＜周期内メッシュ番号"))
            ' The form opens on the last step found in the result file.
            Assert.Equal(CInt(last.Split(",")(1)), Kstep)
            fm1.ComboBox1.SelectedIndex = 1
            fm1.ComboBox2.SelectedIndex = 3      'σx
            fm1.Button1.PerformClick()
            Dim v(,) As Single = StepValues(rep, Kstep, "＜応力データ＞")
            ' The expected maximum is taken over column 1 (σx) of that step's stress rows,
            ' formatted with Str as in Label5.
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
        For Each dat As String In {fx.Dat("beam-time"), fx.Dat("beam-freq")}
            Dim rep As String = Path.ChangeExtension(dat, ".rep")
            Dim fm1 As FEM3VRPos1 = OpenPos1(dat, 2)
            fm1.ComboBox1.SelectedIndex = 1
            ' With magnification 50, each new coordinate must equal the original plus 50 times the
            ' displacement, within 1E-05 of the model size.
            fm1.TextBox1.Text = "50"
            fm1.Button1.PerformClick()
            Dim v(,) As Single = StepValues(rep, Kstep, "＜変位データ＞")
            For np As Integer = 1 To Npoint
                Assert.InRange(Xnew(np) - Xdata(np) - 50 * v(np, 1), -0.00001! * Rlenmax, 0.00001! * Rlenmax)
                Assert.InRange(Znew(np) - Zdata(np) - 50 * v(np, 3), -0.00001! * Rlenmax, 0.00001! * Rlenmax)
            Next
            Dim ink, colored As Integer
            PixelCount(fm1.PictureBox1, ink, colored)
            ' More than 500 sampled ink pixels show that a mesh was drawn.
            Assert.True(ink > 500, rep & " 描画の画素 " & ink)
            fm1.Button2.PerformClick()
        Next
    End Sub
End Class
