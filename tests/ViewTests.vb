''' <summary>
''' アニメーション（FEM3VRPos9）の3D作画：フォームでのアニメーションと保存、座標変換、面リスト、
''' 矩形による要素検索、面切断
''' </summary>
<Collection("例題の計算結果")>
Public Class ViewTests
    Private ReadOnly fx As ExampleResults

    Public Sub New(f As ExampleResults)
        fx = f
    End Sub

    ''' <summary>X方向に n 個並んだ 1×1×1 の要素の梁（X -n/2～n/2、Y、Z -0.5～0.5）と作画の準備</summary>
    Private Shared Sub MakeBeam(ByVal n As Integer)
        ' Keys are "2ne-1+ξ,η,ζ", so element 1 at ξ = 1 and element 2 at ξ = -1 share the key
        ' "2,…" and adjacent elements share their nodes.
        Dim num As New Dictionary(Of String, Integer)
        Dim ne, k As Integer
        Dim s As String
        Nelem = n : Npoint = 0 : Nmat = 1 : KindElem = 0
        ' Arrays are 1-based and sized for 20n nodes, which is more than the count of shared nodes
        ' needs.
        ReDim NNelem(n, 20), NumMat(n), Xdata(20 * n), Ydata(20 * n), Zdata(20 * n)
        For ne = 1 To n
            NumMat(ne) = 1
            For k = 1 To 20
                s = (2 * ne - 1 + LocalCoord(k - 1, 0)) & "," & LocalCoord(k - 1, 1) & "," & LocalCoord(k - 1, 2)
                If Not num.ContainsKey(s) Then
                    Npoint += 1
                    num.Add(s, Npoint)
                    ' Example with n = 2: element 1 at ξ = -1 gives X = 0/2 - 1 = -1, and element
                    ' 2 at ξ = 1 gives 4/2 - 1 = 1.
                    Xdata(Npoint) = (2 * ne - 1 + LocalCoord(k - 1, 0)) / 2.0! - n / 2.0!
                    Ydata(Npoint) = LocalCoord(k - 1, 1) / 2.0!
                    Zdata(Npoint) = LocalCoord(k - 1, 2) / 2.0!
                End If
                NNelem(ne, k) = num(s)
            Next k
        Next ne
        ' Tdisp is reallocated with all zeros, so the beam is drawn with no displacement.
        ReDim Tdisp(Npoint, 3)
        Elem3DPrep()
    End Sub

    ''' <summary>Pos9 の静止画と同じ手順で投影し、面リストを作る（ZRotate 30°、距離倍率3、高さ倍率2）</summary>
    Private Shared Sub ViewBeam()
        Dim ip As Integer
        ' Must run after MakeBeam, because every later step uses Rlenmax and the node arrays it
        ' fills.
        AxisCheck(1, Nelem, Rlenmax, AxisMax, AxisMin, Xdata, Ydata, Zdata)
        For ip = 1 To Npoint
            Xmodel(ip) = Xdata(ip) : Ymodel(ip) = Ydata(ip) : Zmodel(ip) = Zdata(ip)
        Next ip
        TmatrixCalD(0, 0, 30, TransMat)
        ModelTrans(Npoint, Xmodel, Ymodel, Zmodel)
        Eyeh = 2 * Rlenmax : Rlenmodel = 3 * Rlenmax
        CoordiChange(Rlenmodel)
        PerspecCalc(1, Nelem, 0.8 * Rlenmax, Xview, Yview, Zview, Xscreen, Yscreen)
        ' KSelem is reallocated to zero before the face checks fill it.
        ReDim KSelem(Nelem, 6)
        InnerCheck2(1, Nelem)
        EyeCheck(1, Nelem)
        SurfSort(1, Nelem)
    End Sub

    <Fact>
    Public Sub SpinAboutLineOfSightKeepsEyeDirection()
        'Pos9 の Shift 回転（中央部）と同じ合成：視線に向けて傾け、回し、戻す
        Dim t(4, 4), trt(4, 4) As Single
        ' 33.69° is the elevation of the view vector (0,-3,2), atan(2/3).
        Dim eyeAng As Single = 33.69!
        TmatrixCalE(90 - eyeAng, 0, 0, TransMat)
        TmatrixCalD(0, 0, 20, trt)
        TmatMulti(TransMat, trt)
        TmatrixCalE(eyeAng - 90, 0, 0, TransMat)
        TmatMulti(trt, TransMat)
        '視線方向 (0,-Rlenmodel,Eyeh) = (0,-3,2) は動かず、X軸は動く
        Dim v() As Single = {0, -3, 2}
        For i = 1 To 3
            ' Rows 1 to 3 of the composed matrix are applied to v, and each result must return v
            ' to 3 decimals.
            Assert.Equal(v(i - 1), TransMat(i, 1) * v(0) + TransMat(i, 2) * v(1) + TransMat(i, 3) * v(2), 3)
        Next i
        ' The X axis moves, so the composition is not the identity.
        Assert.True(TransMat(1, 1) < 0.99)
        ' The homogeneous term must stay 1.
        Assert.Equal(1.0!, TransMat(4, 4))
    End Sub

    <Fact>
    Public Sub MouseCalcInvertsXYCalc()
        Xlower = 40 : Xupper = 560 : Ylower = 40 : Yupper = 410
        DrawScale(96, 96, 520, 370, -2, 3, -1, 1)
        Dim x As Single = 0.7!, y As Single = -0.4!
        ' XYCalc converts the point in place from drawing units to pixels.
        XYCalc(x, y)
        '上下反転した画素座標で、範囲の左下の点は作画域の中
        Assert.InRange(x, 40, 560)
        Assert.InRange(y, 40, 410)
        Xmouse(1) = x : Ymouse(1) = y : Xmouse(2) = 40 : Ymouse(2) = 40
        ' MouseCalc converts back in place; the second point is set to the corner of the drawing
        ' area.
        MouseCalc()
        Assert.Equal(0.7, Xmouse(1), 4)
        Assert.Equal(-0.4, Ymouse(1), 4)
    End Sub

    <Fact>
    Public Sub SurfSortListsOuterVisibleFacesFarToNear()
        MakeBeam(2)
        ViewBeam()
        '見える外面は要素1の -X 端面(5)、前面(3)、上面(2) と要素2の前面と上面。共有面(1の6、2の5)は出ない
        Assert.Equal(5, NSdraw)
        ' d0 starts huge, and each face's squared distance must not exceed the one before it (with
        ' 0.0001 of float slack), which means far faces come first.
        Dim d0 As Single = 1.0E+30
        For i = 1 To NSdraw
            Assert.False(KEorder(i) = 1 And KSorder(i) = 6 Or KEorder(i) = 2 And KSorder(i) = 5)
            Assert.True(KSorder(i) = 2 Or KSorder(i) = 3 Or KEorder(i) = 1 And KSorder(i) = 5)
            '面中心と視点（視点座標の (0,Eyeh,0)）の距離
            Dim c(2) As Single
            SurfaceSet(KEorder(i), KSorder(i), KsurfPoint)
            For k = 1 To 8
                Dim p As Integer = KsurfPoint(k)
                ' The centroid of the face's 8 nodes is taken relative to the view point.
                c(0) += Xview(p) / 8 : c(1) += (Yview(p) - Eyeh) / 8 : c(2) += Zview(p) / 8
            Next k
            Dim d As Single = c(0) ^ 2 + c(1) ^ 2 + c(2) ^ 2
            Assert.True(d <= d0 + 0.0001)
            d0 = d
        Next i
    End Sub

    <Fact>
    Public Sub ElemSearchKeepsElementsInsideRectangle()
        MakeBeam(3)
        ViewBeam()
        '要素2の投影重心だけを囲む矩形（投影座標）
        Dim gx, gy As Single
        For k = 1 To 20
            gx += Xscreen(NNelem(2, k)) / 20 : gy += Yscreen(NNelem(2, k)) / 20
        Next k
        ' Ymouse(1) is the top and Ymouse(2) the bottom; the rectangle is ±0.01 around element 2's
        ' centroid.
        Xmouse(1) = gx - 0.01! : Xmouse(2) = gx + 0.01! : Ymouse(1) = gy + 0.01! : Ymouse(2) = gy - 0.01!
        KdrawElem(3) = 0
        Dim k1 As Integer = 1, k2 As Integer = 3
        ElemSearch(k1, k2, Xscreen, Yscreen)
        ' Both ends of the range become 2, and elements 1 and 3 are marked as not drawn.
        Assert.Equal({2, 2}, {k1, k2})
        Assert.Equal({0, 1, 0}, {KdrawElem(1), KdrawElem(2), KdrawElem(3)})
        '要素のない矩形では k1 = 0、消えた要素は戻さない
        Xmouse(1) = 100 : Xmouse(2) = 101
        ElemSearch(k1, k2, Xscreen, Yscreen)
        Assert.Equal(0, k1)
    End Sub

    <Fact>
    Public Sub PlaneCutHidesElementsBeyondPlane()
        ' With three elements, the centroids are at X = -1, 0 and 1.
        MakeBeam(3)
        AxisCheck(1, Nelem, Rlenmax, AxisMax, AxisMin, Xdata, Ydata, Zdata)
        KE3DCut(1) = 0 : KE3DCut(2) = 0 : KE3DCut(3) = 0
        Dim fm As New E3DPlaneCut()
        fm.Show()
        ' The cut position box starts at "0".
        Assert.Equal("0", fm.TextBox1.Text)
        'X = 0.2 より大きい側を残す：重心 X = 1 の要素3だけが残る（要素2の重心は0）
        fm.TextBox1.Text = "0.2"
        fm.RadioButton5.Checked = True
        Using a As New Answerer
            fm.Button1.PerformClick()
        End Using
        Assert.Equal({0, 0, 1}, {KdrawElem(1), KdrawElem(2), KdrawElem(3)})
        Assert.Equal({1, 1, 2}, {KE3DCut(1), KE3DCut(2), KE3DCut(3)})
    End Sub

    ''' <summary>
    ''' 例題（片持ち梁の一般応答）を主画面で計算し、アニメーションの設定 → FEM3VRPos9 で開始（全出力ステップ）、
    ''' 保存ファイル設定と保存開始で1ステップ1枚の JPEG（base.jpg、base_0001.jpg…）を書く
    ''' </summary>
    <Fact>
    Public Sub AnimationPlaysAndSavesOneJpegPerFrame()
        Kscreen = 1
        ' One Answerer covers the whole block, because both the end-of-animation message and the
        ' save dialog appear during clicks.
        Using a As New Answerer With {.FileName = Path.Combine(fx.Dir, "beam-time.jpg")}
            Dim pos9 As FEM3VRPos9 = OpenAnimation(fx.Dat("beam-time"))
            pos9.TextBox7.Text = "0"
            pos9.Button1.PerformClick()
            Assert.Contains(a.Messages, Function(m) m.StartsWith("動作終了|"))
            ' More than 1000 dark pixels shows that something was drawn.
            Assert.True(NonWhite(pos9.PictureBox1.Image) > 1000)
            '出力ステップ 0,2,…,60 の31枚
            pos9.Button6.PerformClick()
            pos9.Button7.PerformClick()
            pos9.Close()
        End Using
        Dim jpg() As String = Directory.GetFiles(fx.Dir, "*.jpg")
        ' An ordinal sort puts "beam-time.jpg" before "beam-time_0001.jpg", because '.' sorts
        ' before '_'.
        Array.Sort(jpg, StringComparer.Ordinal)
        Assert.Equal(31, jpg.Length)
        Assert.Equal(Path.Combine(fx.Dir, "beam-time.jpg"), jpg(0))
        Assert.Equal(Path.Combine(fx.Dir, "beam-time_0030.jpg"), jpg(30))
        Using img As Image = Image.FromFile(jpg(7))
            Assert.True(NonWhite(img) > 1000)
        End Using
        ' Frames 0 and 7 must differ in their bytes, so the saved frames change over time.
        Assert.NotEqual(File.ReadAllBytes(jpg(0)), File.ReadAllBytes(jpg(7)))
    End Sub

    ''' <summary>
    ''' 変位の倍率は再生するステップ（出力時間間隔の倍率 4 なら 0,4,…,60）の最大変位から決まる。.rep が 2 ステップごとで、
    ''' 再生しないステップ 2 の変位が大きくても倍率は 200（最大 |δZ| 2.655E-4 と長さ 1 から 0.1/2.655E-4 ≒ 377 を 1,2,5 に丸め）
    ''' </summary>
    <Fact>
    Public Sub AnimationScaleComesFromThePlayedSteps()
        Dim r As String() = File.ReadAllLines(fx.Rep("beam-time"))
        ' The search starts after the first time heading, so it finds the second heading, which
        ' the next line checks is step 2.
        Dim k As Integer = Array.FindIndex(r, Array.FindIndex(r, Function(a) a.StartsWith("＜時間メッシュ番号")) + 1, Function(a) a.StartsWith("＜時間メッシュ番号"))
        Assert.StartsWith("＜時間メッシュ番号、時間＞, 2,", r(k))
        ' +2 skips the block heading and the column titles, which lands on node 1.
        k = Array.IndexOf(r, "＜変位データ＞", k) + 2
        ' The first four fields (time, node, δX, δY) are kept and δZ is replaced with -.01.
        r(k) = String.Join(",", r(k).Split(","c).Take(4)) & ", -.01"
        File.WriteAllLines(Path.Combine(fx.Dir, "beam-time4.rep"), r)
        File.WriteAllText(Path.Combine(fx.Dir, "beam-time4.dat"), File.ReadAllText(fx.Dat("beam-time")).Replace("出力時間間隔の倍率,2", "出力時間間隔の倍率,4"))
        Kscreen = 1
        Dim pos9 As FEM3VRPos9 = OpenAnimation(Path.Combine(fx.Dir, "beam-time4.dat"))
        ' Str(200.0!) gives " 200" with a leading space.
        Assert.Equal(Str(200.0!), pos9.TextBox4.Text)
        pos9.Close()
    End Sub

    ''' <summary>結果ファイルが途中で切れていれば、メッセージを出して閉じ、作画に進まない</summary>
    <Fact>
    Public Sub ResultFileEndingEarlyClosesAnimationWithMessage()
        ' MakeBeam supplies the mesh directly, so no input file is read.
        MakeBeam(2)
        KAnal = 0 : TimeMax = 0.01 : DTime = 0.001 : Nstep = 2 : Kscreen = 1
        Fy = Path.Combine(Path.GetTempPath(), "fem3view-bad.rep")
        File.WriteAllLines(Fy, {"＜時間メッシュ番号、時間＞, 0, 0", "＜変位データ＞", "時間、節点番号、δX、δY、δZ"})
        Dim errs As New List(Of Exception)
        ' The handler collects exceptions from UI event handlers so the test can assert that none
        ' escaped; it is removed afterwards so it does not affect other tests.
        Dim h As System.Threading.ThreadExceptionEventHandler = Sub(s, e) errs.Add(e.Exception)
        AddHandler Application.ThreadException, h
        Dim pos9 As New FEM3VRPos9()
        Using a As New Answerer
            pos9.Show()
            Assert.Contains(a.Messages, Function(m) m.StartsWith("データエラー|"))
        End Using
        RemoveHandler Application.ThreadException, h
        Assert.Empty(errs)
        ' The form closes itself during Show after the message.
        Assert.True(pos9.IsDisposed)
    End Sub

    '主フォームに入力データ dat を入れてアニメーション → FEM3VRPost の設定を押し、開いた FEM3VRPos9 を返す
    Private Shared Function OpenAnimation(ByVal dat As String) As FEM3VRPos9
        Dim main As New FEM3VRMain()
        main.Show()
        main.TextBox1.Text = dat
        ' Button6 opens FEM3VRPost, and that form's Button1 opens FEM3VRPos9; Last() picks the
        ' newest of each.
        main.Button6.PerformClick()
        main.Close()
        Application.OpenForms.OfType(Of FEM3VRPost).Last().Button1.PerformClick()
        Return Application.OpenForms.OfType(Of FEM3VRPos9).Last()
    End Function

    '白でない画素の数
    Private Shared Function NonWhite(ByVal img As Image) As Integer
        ' Copying into a Bitmap allows GetPixel whatever format the image was loaded in.
        Dim b As New Bitmap(img)
        Dim n As Integer
        For y = 0 To b.Height - 1
            For x = 0 To b.Width - 1
                ' Only the red channel is compared; anything below 200 counts as not white.
                If b.GetPixel(x, y).R < 200 Then n += 1
            Next x
        Next y
        Return n
    End Function

End Class
