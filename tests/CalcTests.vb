''' <summary>
''' 振動応答計算（FEM3VRCal3 の CG、ICCG と FEM3VRCal4 のスカイライン法）を、開始フォームから
''' プログラムと同じ順に開いて実行し、書かれた結果ファイルの値を確かめる。
''' 手計算と比べる小さなモデル（20節点要素1個、または例題の梁の構造データ）の入力データは、入力データ形式のままテストの中で書く。
''' </summary>
Public Class CalcTests

    ''' <summary>
    ''' Each test process gets its own folder under the temp path, so separate runs do not overwrite
    ''' each other's files. Results land beside their input, because RunMain changes only the
    ''' extension.
    ''' </summary>
    Private Shared ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "FEM3VRCalcTests" & Diagnostics.Process.GetCurrentProcess().Id)

    ''' <summary>入力データファイルの内容（既定は荷重なし、ＭＫ型、一般応答）</summary>
    Private Class InputData
        ''' <summary>
        ''' All four switches default to 0. Write puts them under the analysis conditions, and KAnal
        ''' 0 also selects the time-table form of the vibration force.
        ''' </summary>
        Public KAnal, KindSLoad, KindVEqua, KindDamp As Integer
        ''' <summary>
        ''' Times holds the cutoff time, time step, vibration-force interval multiplier and output
        ''' interval multiplier. Freqs holds the frequency, divisions per period, maximum iterations
        ''' and convergence ratio, in the order of the labels Write emits.
        ''' </summary>
        Public Times As String = "0.001,0.0005,1,1", Freqs As String = "0,0,0,0"
        '材料（E、ν、単位体積重量）は | で区切って並べる
        Public Mat As String = "1E+06, 0, 9.8"
        ''' <summary>
        ''' Body fields are the gravity load switch, direction multipliers, rotation axis, rotation
        ''' speed and gravity acceleration; Write splits them on |.
        ''' </summary>
        Public Body As String = "0|0,0,-1|0|0|9.8"
        Public Struct As String = ""   '構造データ（空なら 1×1×1 の要素1個を書く）
        ''' <summary>
        ''' Each list becomes one section whose count line is its Count, so an empty list writes a
        ''' count of 0.
        ''' </summary>
        Public BoundP, BoundS, Force, ForceA, Surf, Spring, Damp As New List(Of String)
        '反復法は右辺が0の方程式を解けない（0/0）ので、既定で節点25に小さな X 方向の振動外力を与える
        Public VibPoint As New List(Of String) From {"25, 1, 0, 0"}, VibData As New List(Of String) From {"0, 0.001", "1, 0.001"}

        '構造データ（1×1×1 の要素1個）と入力データを書き、入力データファイルのパスを返す
        Public Function Write(ByVal name As String) As String
            ' Local coordinates -1..1 are mapped by (c+1)/2 to 0..1. Corner (-1,-1,-1) becomes
            ' (0,0,0), and the element is the unit cube with nodes 1..20 in LocalCoord order.
            Dim s As New List(Of String) From {"＜＜3D構造データ＞＞", name, "要素の種類,0", "＜節点データ＞", "節点数,20", "節点番号、X座標、Y座標、Z座標"}
            For k = 0 To 19
                s.Add($"{k + 1}, {(LocalCoord(k, 0) + 1) / 2}, {(LocalCoord(k, 1) + 1) / 2}, {(LocalCoord(k, 2) + 1) / 2}")
            Next
            s.AddRange({"＜要素データ＞", "要素数,1", "要素番号、材料番号、節点番号1～20", "1, 1, " & String.Join(", ", Enumerable.Range(1, 20)), "END"})
            Directory.CreateDirectory(WorkDir)
            If Struct = "" Then
                ' Struct keeps this name, so a second Write on the same object refers to the cube
                ' already written instead of writing it again.
                Struct = name & "-s.dat"
                File.WriteAllLines(Path.Combine(WorkDir, Struct), s)
            End If
            Dim t() As String = Times.Split(","c), q() As String = Freqs.Split(","c), b() As String = Body.Split("|"c)
            s = New List(Of String) From {"＜＜3D振動応答解析の入力データ＞＞", name, "構造データファイル," & Struct, "＜解析条件＞",
                "解析種類," & KAnal, "静荷重," & KindSLoad, "振動方程式," & KindVEqua, "減衰," & KindDamp, "振動外力,0", "拘束の扱い,0",
                "＜一般応答の条件＞", "計算打切り時間," & t(0), "計算時間間隔," & t(1), "振動外力時間間隔の倍率," & t(2), "出力時間間隔の倍率," & t(3),
                "＜周波数応答の条件＞", "振動数," & q(0), "１周期分割数," & q(1), "最大繰返し数," & q(2), "収束判定誤差比率," & q(3),
                "＜材料データ＞", "材料数," & Mat.Split("|"c).Length, "材料番号、ヤング係数、ポアソン比、単位体積重量",
                "＜減衰データ＞", "質量比例係数,0", "剛性比例係数,0"}
            ' Each material row is inserted just before the damping heading, which keeps the rows
            ' under the material heading in Mat order. Material k is the k-th |-separated entry.
            For k = 1 To Mat.Split("|"c).Length
                s.Insert(s.IndexOf("＜減衰データ＞"), k & ", " & Mat.Split("|"c)(k - 1))
            Next
            Section(s, "＜節点境界条件＞", BoundP)
            Section(s, "＜面境界条件＞", BoundS)
            Section(s, "＜節点荷重＞", Force)
            Section(s, "＜座標位置荷重＞", ForceA)
            Section(s, "＜面荷重＞", Surf)
            s.AddRange({"＜物体力＞", "重力荷重," & b(0), "重力方向の倍率," & b(1), "回転軸," & b(2), "回転数," & b(3), "重力加速度," & b(4)})
            Section(s, "＜ばねデータ＞", Spring)
            Section(s, "＜ダンパーデータ＞", Damp)
            Section(s, "＜振動外力データ＞", VibPoint)
            ' General response takes the vibration force as a counted time table. The other
            ' analysis gets amplitude and phase rows under a heading, with no count line.
            If KAnal = 0 Then
                Section(s, "＜振動外力の時間データ＞", VibData)
            Else
                s.Add("＜振動外力の振幅データ＞") : s.Add("振幅、位相（度）") : s.AddRange(VibData)
            End If
            s.Add("END")
            File.WriteAllLines(Path.Combine(WorkDir, name & ".dat"), s)
            Return Path.Combine(WorkDir, name & ".dat")
        End Function

        ''' <summary>
        ''' The count written is rows.Count, and a single heading line comes before the rows.
        ''' </summary>
        Private Shared Sub Section(ByVal s As List(Of String), ByVal mark As String, ByVal rows As List(Of String))
            s.Add(mark) : s.Add("件数," & rows.Count) : s.Add("項目") : s.AddRange(rows)
        End Sub
    End Class

    '計算中に開いたメッセージボックスの「見出し|本文」と、フォームで起きた例外の名前
    Private Shared ReadOnly Dialogs As New List(Of String)

    Shared Sub New()
        ' The handler is registered once for the class. Any unhandled exception on the forms'
        ' thread then adds its type name to Dialogs, so a test expecting only message texts fails.
        AddHandler Application.ThreadException, Sub(o, e) Dialogs.Add(e.Exception.GetType().Name)
    End Sub

    '開始フォームで入力データファイル f を解法 solver（0:CG 1:ICCG 2:スカイライン）で計算し、結果ファイルの行を返す
    Private Shared Function RunMain(ByVal f As String, ByVal solver As Integer, Optional ByVal finish As Integer = 1) As String()
        ' Messages from the Answerer are put before any exception names collected during the run.
        Dialogs.Clear()
        Using a As New Answerer
            ' finish is the value TestSupport.RunMain must return. With 0, the run is expected to
            ' stop early and no result file is read.
            Assert.Equal(finish, TestSupport.RunMain(f, solver))
            Dialogs.InsertRange(0, a.Messages)
        End Using
        If finish = 0 Then Return Nothing
        ' The result file is the input path with its extension changed to .rep.
        Return File.ReadAllLines(Path.ChangeExtension(f, ".rep"))
    End Function

    '最大値表の項目 name（δX など）の最大値と時間
    Private Shared Function MaxValue(ByVal rep() As String, ByVal name As String, Optional ByRef t As Single = 0) As Single
        ' IndexOf returns -1 when the heading is missing, which the k > 0 assertion also rejects.
        ' The search starts at the heading, so rows earlier in the file are never matched.
        Dim k As Integer = Array.IndexOf(rep, "＜最大値データ＞")
        Assert.True(k > 0, "最大値表がない")
        For k = k To rep.Length - 1
            ' A matching row holds the maximum in column 1 and its time in column 3.
            If rep(k).StartsWith(name & ",") Then
                t = CSng(rep(k).Split(","c)(3))
                Return CSng(rep(k).Split(","c)(1))
            End If
        Next k
        Throw New Xunit.Sdk.XunitException(name & " がない")
    End Function

    '最初の出力ステップの節点 node の変位（X、Y、Z）
    Private Shared Function FirstDisp(ByVal rep() As String, ByVal node As Integer) As Single()
        ' Offset 1 from the first ＜変位データ＞ is the heading, so offset 1 + node is that node's row.
        ' Column 1 is checked to be the node number, and columns 2..4 are X, Y, Z.
        Dim a() As String = rep(Array.IndexOf(rep, "＜変位データ＞") + 1 + node).Split(","c)
        Assert.Equal(node, CInt(a(1)))
        Return {CSng(a(2)), CSng(a(3)), CSng(a(4))}
    End Function

    ''' <summary>
    ''' 例題（片持ち梁）の一般応答（先端の衝撃荷重）と周波数応答（基部の加速度）が最後まで計算され、結果ファイルに
    ''' 見出し、全出力ステップ、最大値表が書かれる。最大変位は3つの解法で同じ
    ''' </summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub ExamplesRunToTheResultFile(ByVal solver As Integer)
        Dim rep() As String, t As Single
        ' The example files are copied so the calculation writes its results in WorkDir, not
        ' beside the files in Examples.
        Directory.CreateDirectory(WorkDir)
        For Each f In {"beam-struct.dat", "beam-time.dat", "beam-freq.dat"}
            File.Copy(Path.Combine(Examples, f), Path.Combine(WorkDir, f), True)
        Next
        rep = RunMain(Path.Combine(WorkDir, "beam-time.dat"), solver)
        Assert.Equal("解析種類：一般応答", rep(3))
        Assert.Equal(31, rep.Count(Function(a) a.StartsWith("＜時間メッシュ番号、時間＞")))   '0～0.03 秒を2ステップごと
        Assert.Equal(-0.0002655, MaxValue(rep, "δZ", t), 7)
        Assert.Equal(0.008, t, 4)
        Assert.StartsWith("END", rep.Last())
        Assert.Contains("δZ", CalcRes)
        rep = RunMain(Path.Combine(WorkDir, "beam-freq.dat"), solver)
        Assert.Equal("解析種類：周波数応答", rep(3))
        Assert.Equal(21, rep.Count(Function(a) a.StartsWith("＜周期内メッシュ番号、角度、周期内時間＞")))  '角度0と1周期20分割
        Assert.Equal(-0.000187, MaxValue(rep, "δZ"), 6)
    End Sub

    ''' <summary>
    ''' 自由振動の周期：1×1×1 の要素（質量 m = 1）を X、Y 拘束し、節点1の Z ばね k = 4π² m（周期1秒）で支える。
    ''' 一定の力 -k を加え続けると、変位は 0 と -2 の間を振動し、最大 -2 は半周期の 0.5 秒（刻み 0.01 秒）。
    ''' 力は時間0から働き、初期加速度 -k/m から、最初の刻みの後の変位（節点1から遠い角の節点7）は -k・dt²/2
    ''' </summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub SpringMassVibratesWithItsPeriod(ByVal solver As Integer)
        ' With m = 1, k = 4π² ≈ 39.48 gives ω = √(k/m) = 2π, which is a period of 1 s.
        Dim t As Single, k As Double = 4 * Math.PI ^ 2
        ' Unit weight 9.8 over acceleration 9.8 gives density 1, so the unit cube has mass 1.
        ' Steps of 0.01 s run to 0.6 s, past the expected peak at 0.5 s, with output every step.
        Dim d As New InputData With {.Mat = "1E+05, 0, 9.8", .Times = "0.6,0.01,60,1"}
        ' Faces 3 to 6 restrain X and Y only, which leaves Z as the single motion.
        For face = 3 To 6
            d.BoundS.Add($"1, {face}, 1, 1, 0, 0, 0, 0")
        Next
        d.Spring.Add($"1, 0, 0, 0, {k}, 0, 0, 0")
        d.VibPoint(0) = "1, 0, 0, 1"
        ' A constant force -k moves the static position to -1, so the motion swings between 0 and
        ' -2.
        d.VibData(0) = $"0, {-k}" : d.VibData(1) = $"1, {-k}"
        Dim rep() As String = RunMain(d.Write("period"), solver)
        Assert.Equal(-2, MaxValue(rep, "δZ", t), 2)
        ' Skipping past the first displacement block makes FirstDisp read the second output step.
        ' The expected value is -k·0.01²/2 ≈ -0.00197.
        Assert.Equal(-k * 0.01 ^ 2 / 2, FirstDisp(rep.Skip(Array.IndexOf(rep, "＜変位データ＞") + 1).ToArray(), 7)(2), 4)
        Assert.Equal(0.5, t, 3)
    End Sub

    ''' <summary>
    ''' 静荷重の手計算（例題の片持ち梁 1×0.1×0.1、20節点要素4個、ν=0）：
    ''' 基部固定で先端面に引張の面圧 p なら先端の δX = pL/E、先端面に強制変位 δ なら中央（節点25）で δ/2。
    ''' Y、Z を全節点で拘束して X は節点1のばね k だけで支えると、自重、面圧、座標位置荷重の合力 R で節点1は R/k
    ''' </summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub StaticBarGivesHandResults(ByVal solver As Integer)
        Directory.CreateDirectory(WorkDir)
        File.Copy(Path.Combine(Examples, "beam-struct.dat"), Path.Combine(WorkDir, "beam-struct.dat"), True)
        ' The example beam is 1×0.1×0.1, with E = 2E+11 and unit weight 77000. Gravity is off in
        ' the default Body.
        Dim d As New InputData With {.KindSLoad = 1, .Struct = "beam-struct.dat", .Mat = "2E+11, 0, 77000"}
        d.BoundS.Add("1, 5, 1, 1, 1, 0, 0, 0")
        ' A negative pressure on the tip face pulls. p = 1E+06 over L = 1 gives δX = 1E+06/2E+11 =
        ' 5E-06 at tip node 49.
        d.Surf.Add("4, 6, -1E+06")
        Assert.Equal(0.000005, FirstDisp(RunMain(d.Write("bar-p"), solver), 49)(0), 9)
        d.Surf.Clear()
        ' The base stays fixed and the tip face is forced 0.001 in X, so midpoint node 25 moves
        ' 0.0005.
        d.BoundS.Add("4, 6, 1, 0, 0, 0.001, 0, 0")
        Assert.Equal(0.0005, FirstDisp(RunMain(d.Write("bar-d"), solver), 25)(0), 7)
        ' Clearing removes both the base fixing and the forced displacement, so X is held only by
        ' the spring added below.
        d.BoundS.Clear()
        For e = 1 To 4
            For face = 3 To 6
                d.BoundS.Add($"{e}, {face}, 0, 1, 1, 0, 0, 0")
            Next
        Next
        ' R = -770 (weight) - 1000 (positive pressure pushes the +X tip face toward -X) - 230
        ' (point load) = -2000 N. Node 1 therefore moves -2000/2E+09 = -1E-06.
        d.Spring.Add("1, 0, 2E+09, 0, 0, 0, 0, 0")
        d.Body = "1|-1,0,0|0|0|9.8"           '自重 770 N を -X へ
        d.Surf.Add("4, 6, 100000")            '先端面の面圧 1000 N
        d.ForceA.Add("0.6, 0.03, 0.07, -230, 0, 0")
        Assert.Equal(-0.000001, FirstDisp(RunMain(d.Write("bar-r"), solver), 1)(0), 10)
    End Sub

    ''' <summary>
    ''' ばね（ファイルのばね定数は正、計算では Cspring = -k）の手計算：要素（E≒0）の角節点1～8だけ自由で、
    ''' 各々 X、Y、Z の接地ばね k0 = 1、節点7→1 に対角線方向 n のばね k = 3。節点7に X 方向の力1なら
    ''' 和 u7+u1 = (1,0,0)、差 (I + 2k・nnᵀ)(u7-u1) = (1,0,0) から u7 = (6,-1,-1)/7、u1 = (1,1,1)/7
    ''' </summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub SpringsGiveHandResults(ByVal solver As Integer)
        ' E = 1E-06 makes the element add almost no stiffness, so the springs alone carry the
        ' load.
        Dim d As New InputData With {.KindSLoad = 1, .Mat = "1E-06, 0, 9.8", .Times = "0.02,0.01,1,1"}
        For k = 1 To 20
            ' Midside nodes 9..20 are fixed. Each corner node gets grounded springs of 1 in X, Y
            ' and Z.
            If k > 8 Then d.BoundP.Add($"{k}, 1, 1, 1, 0, 0, 0") Else d.Spring.Add($"{k}, 0, 1, 1, 1, 0, 0, 0")
        Next
        ' A second field of 1 ties node 7 to node 1 instead of to ground, with stiffness 3.
        d.Spring.Add("7, 1, 3, 0, 0, 0, 0, 0")
        d.Force.Add("7, 1, 0, 0")
        ' The single element has only nodes 1..20, so the default force point 25 is moved to node
        ' 7.
        d.VibPoint(0) = "7, 0, 1, 0"
        Dim rep() As String = RunMain(d.Write("spring"), solver)
        Dim u7() As Single = FirstDisp(rep, 7), u1() As Single = FirstDisp(rep, 1)
        ' Check: u7 - u1 = (5,-2,-2)/7, and nnᵀ of it is (1,1,1)/21. Then (5,-2,-2)/7 +
        ' 6·(1,1,1)/21 = (1,0,0).
        Dim want() As Double = {6 / 7, -1 / 7, -1 / 7, 1 / 7, 1 / 7, 1 / 7}, got() As Single = {u7(0), u7(1), u7(2), u1(0), u1(1), u1(2)}
        For k = 0 To 5
            Assert.Equal(want(k), got(k), 5)
        Next
    End Sub

    ''' <summary>
    ''' 周波数応答（KAnal 1）とダンパーの手計算：上の要素の角節点1～8（質量 m）に接地ばね k0 = m(2π)²（固有振動数 1 Hz）、
    ''' 節点7→1 に対角線方向 n のダンパー c。節点7に n 方向の力 F sin ωt（0.4 Hz）なら、和 u7+u1 は減衰なしで
    ''' F/a（a = k0 - mω²）、差 u7-u1 は F/(a + i・2cω)。δX の最大は |和 + 差|/(2√3)
    ''' </summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub DamperFrequencyResponseGivesHandAmplitude(ByVal solver As Integer)
        ' c makes b = 2cω ≈ a ≈ 0.936, where a = m(4π² - ω²) = m·33.16 with ω² = 6.317.
        Const m As Double = 7 / 248.0, w As Double = 2 * Math.PI * 0.4, c As Double = 0.18621
        ' k0 = m(2π)² puts the natural frequency at 1 Hz, above the 0.4 Hz drive.
        Dim k0 As Double = m * 4 * Math.PI ^ 2
        Dim d As New InputData With {.KAnal = 1, .KindVEqua = 1, .KindDamp = 1, .Mat = "1E-06, 0, 9.8", .Freqs = "0.4,40,40,0.001"}
        For k = 1 To 20
            If k > 8 Then d.BoundP.Add($"{k}, 1, 1, 1, 0, 0, 0") Else d.Spring.Add($"{k}, 0, {k0}, {k0}, {k0}, 0, 0, 0")
        Next
        d.Damp.Add($"7, 1, 0, 0, 0, {c}")
        d.VibPoint(0) = "7, 1, 1, 1"
        d.VibData.Clear()
        ' Amplitude 0.57735 ≈ 1/√3 in each of X, Y and Z, with phase 0, is a unit force along the
        ' diagonal n.
        d.VibData.AddRange({"0.57735, 0", "0.57735, 0", "0.57735, 0"})
        Dim rep() As String = RunMain(d.Write("damper"), solver)
        ' The hand result treats m as a corner node's lumped mass, which is checked on the first
        ' diagonal term.
        Assert.Equal(m, RMmatrix(1), 6)
        Dim a As Double = k0 - m * w * w, b As Double = 2 * c * w
        ' re and im are the parts of 1/a + 1/(a + ib). With b ≈ a they are 1.5/a and -0.5/a, so
        ' |sum| ≈ 1.581/0.936 ≈ 1.689 and the expected δX is about 1.689/(2√3) ≈ 0.488.
        Dim re As Double = 1 / a + a / (a * a + b * b), im As Double = -b / (a * a + b * b)
        Assert.Equal(Math.Sqrt((re * re + im * im) / 12), Math.Abs(MaxValue(rep, "δX")), 3)
    End Sub

    ''' <summary>
    ''' 要素でつながらない節点間（梁の節点9と56）のダンパーと、基部の固定に加えた先端面の強制変位（節点8個）のある梁も、
    ''' ICCG とスカイライン法で同じ応答になる（CG はこの系を Neff 回の反復で解き切れない）
    ''' </summary>
    <Fact>
    Public Sub DamperAcrossElementsGivesSameResponseInBothForms()
        Directory.CreateDirectory(WorkDir)
        File.Copy(Path.Combine(Examples, "beam-struct.dat"), Path.Combine(WorkDir, "beam-struct.dat"), True)
        ' ν = 0.3, and output comes every 2 steps of 0.0005 s up to 0.006 s. Only the two solvers'
        ' maxima are compared.
        Dim d As New InputData With {.KindVEqua = 1, .KindDamp = 1, .Struct = "beam-struct.dat", .Mat = "2.05E+11, 0.3, 77000", .Times = "0.006,0.0005,10,2"}
        d.BoundS.Add("1, 5, 1, 1, 1, 0, 0, 0")
        d.BoundS.Add("4, 6, 1, 0, 0, 0.001, 0, 0")
        ' Nodes 9 and 56 share no element, so the damper couples degrees of freedom that no
        ' element links.
        d.Damp.Add("9, 56, 0, 0, 0, 2000")
        d.VibPoint(0) = "55, 0, 0, 1"
        d.VibData.Clear()
        ' The force at node 55 in Z rises to -1000 and falls back to 0.
        d.VibData.AddRange({"0, 0", "1, -1000", "2, 0"})
        Dim f As String = d.Write("beam-damper")
        Dim z3 As Single = MaxValue(RunMain(f, 1), "δZ"), z4 As Single = MaxValue(RunMain(f, 2), "δZ")
        ' Solver 1 (ICCG) and solver 2 (skyline) must agree to 9 decimals.
        Assert.Equal(z3, z4, 9)
    End Sub

    ''' <summary>構造の外にある座標位置荷重はメッセージで知らせて計算をやめ、閉じたフォームで例外を起こさず、End に至らない</summary>
    <Theory>
    <InlineData(0)>
    <InlineData(2)>
    Public Sub LoadPointOutsideIsReported(ByVal solver As Integer)
        Dim d As New InputData With {.KindSLoad = 1, .Mat = "100, 0, 9.8", .Times = "0.02,0.01,1,1"}
        d.BoundS.Add("1, 5, 1, 1, 1, 0, 0, 0")
        ' x = 5 lies beyond the unit cube (0..1), so no element contains the point.
        d.ForceA.Add("5, 0.5, 0.5, 0, 0, -1")
        d.VibPoint(0) = "7, 0, 0, 1"
        RunMain(d.Write("outside"), solver, 0)
        ' Exactly one entry is expected; an exception name from ThreadException would make the
        ' list longer.
        Assert.Equal({"データエラー|座標位置荷重の座標が構造外にあります！"}, Dialogs)
    End Sub

    ''' <summary>
    ''' 材料の違う要素の応力：離れた2個の立方体（要素1：材料1 E、節点21～40、要素2：材料3 2E、節点1～20）を
    ''' X=0 面で固定し、X=1 面に引張の面圧 p、2p（ν=0）。σx は要素ごとに p と 2p
    ''' </summary>
    <Fact>
    Public Sub StressUsesEachElementsMaterial()
        ' The two cubes are written by hand because InputData.Write builds only a single cube.
        Dim s As New List(Of String) From {"＜＜3D構造データ＞＞", "2 cubes", "要素の種類,0", "＜節点データ＞", "節点数,40", "節点番号、X座標、Y座標、Z座標"}
        Dim nodes As String = ""
        For e = 1 To 2
            For k = 0 To 19
                ' Element 1 uses nodes 21..40. Element 2 uses 2..20 and then 1 for local node 20,
                ' matching its element row, and is shifted 2 in Y so the cubes do not touch.
                s.Add($"{If(e = 1, 21 + k, If(k = 19, 1, k + 2))}, {(LocalCoord(k, 0) + 1) / 2}, {(LocalCoord(k, 1) + 1) / 2 + 2 * (e - 1)}, {(LocalCoord(k, 2) + 1) / 2}")
            Next
        Next
        s.AddRange({"＜要素データ＞", "要素数,2", "要素番号、材料番号、節点番号1～20",
                    "1, 1, " & String.Join(", ", Enumerable.Range(21, 20)), "2, 3, " & String.Join(", ", Enumerable.Range(2, 19)) & ", 1", "END"})
        Directory.CreateDirectory(WorkDir)
        File.WriteAllLines(Path.Combine(WorkDir, "cubes-s.dat"), s)
        ' Element 2 takes material 3 (E = 2E+05), not the second entry of the list.
        Dim d As New InputData With {.KindSLoad = 1, .Struct = "cubes-s.dat", .Mat = "1E+05, 0, 9.8|1E+05, 0, 9.8|2E+05, 0, 9.8"}
        d.BoundS.AddRange({"1, 5, 1, 1, 1, 0, 0, 0", "2, 5, 1, 1, 1, 0, 0, 0"})
        d.Surf.AddRange({"1, 6, -100", "2, 6, -200"})
        Dim rep() As String = RunMain(d.Write("cubes"), 2)
        ' With ν = 0, each cube's stress equals its pressure whatever E is. If element 2's strain
        ' 200/2E+05 were turned into stress with element 1's E, it would give 100 and the maximum
        ' would drop to 100.
        Assert.Equal(200, MaxValue(rep, "σx"), 2)
    End Sub

    ''' <summary>
    ''' 要素の規則（2×1×1 の直方体）：形状関数は和が1で自分の節点で1、他の節点で0。全体座標微分は座標の微分（1 と 0）を再現し、
    ''' det J は体積/8、XG はガウス点の座標。外挿行列 Tr の各行の和は1で、2次の場のガウス点値を節点値に戻す。
    ''' 各面の8節点から求める法線は外向きの単位ベクトルで、RinvJ の列から積分した面積は面の面積。
    ''' 集中質量の和は要素の質量（単位体積重量・体積/重力加速度）
    ''' </summary>
    <Fact>
    Public Sub ElementFunctionsFollowTheirRules()
        Dim det, sum, dxx, dxy As Double
        ' The shared arrays are set directly to one 2×1×1 element, without reading a file.
        Npoint = 20 : Nelem = 1 : KindElem = 0
        ReDim NNelem(1, 20), NumMat(1), Xdata(20), Ydata(20), Zdata(20), DataMat(1, 3)
        For k = 1 To 20
            ' x = c+1 spans 0..2, and y, z = (c+1)/2 span 0..1. So ∂x/∂ξ = 1, ∂y/∂η = ∂z/∂ζ = 0.5,
            ' and det J = 0.25, which is the volume 2 divided by 8.
            NNelem(1, k) = k : Xdata(k) = LocalCoord(k - 1, 0) + 1 : Ydata(k) = (LocalCoord(k - 1, 1) + 1) / 2 : Zdata(k) = (LocalCoord(k - 1, 2) + 1) / 2
            XE(k) = Xdata(k) : YE(k) = Ydata(k) : ZE(k) = Zdata(k)
        Next
        ' The three points are an interior point, a corner and a point on the face ζ = 1.
        For Each p In {New Double() {0.3, -0.7, 0.1}, New Double() {-1, 1, -1}, New Double() {0, 0.5, 1}}
            ShapeFunc(1, p(0), p(1), p(2))
            JacobElem(1, 1, 5, det)
            sum = 0 : dxx = 0 : dxy = 0
            For k = 1 To 20
                ' Σ Dx·X is ∂x/∂x = 1, and Σ Dx·Y is ∂y/∂x = 0.
                sum += Shape(k) : dxx += Dx(k) * XE(k) : dxy += Dx(k) * YE(k)
            Next
            Assert.Equal(1, sum, 12)
            Assert.Equal(0.25, det, 12)
            Assert.Equal(1, dxx, 10)
            Assert.Equal(0, dxy, 10)
            Assert.Equal(p(0) + 1, XG(5), 10)
        Next
        For j = 1 To 20
            ShapeFunc(1, LocalCoord(j - 1, 0), LocalCoord(j - 1, 1), LocalCoord(j - 1, 2))
            For k = 1 To 20
                Assert.Equal(If(j = k, 1.0, 0.0), Shape(k), 12)
            Next
        Next

        ' g holds the 3-point Gauss abscissae ±√0.6 and 0.
        Dim tr(20, 27) As Single, g() As Double = {-Math.Sqrt(0.6), 0, Math.Sqrt(0.6)}
        Dim f As Func(Of Double, Double, Double, Double) = Function(x, y, z) x * x - 2 * y * z + z + 3
        TrSet(tr)
        For kc = 1 To 20
            Dim rs As Double = 0, v As Double = 0
            For kk = 1 To 27
                ' Index kk runs ζ fastest, then η, then ξ: kk = 14 is (0,0,0) and kk = 1 is
                ' (-√0.6,-√0.6,-√0.6).
                rs += tr(kc, kk) : v += tr(kc, kk) * f(g((kk - 1) \ 9), g(((kk - 1) \ 3) Mod 3), g((kk - 1) Mod 3))
            Next
            Assert.Equal(1, rs, 5)
            ' f is quadratic, so extrapolating through Tr is exact up to the single-precision
            ' rounding of Tr.
            Assert.Equal(f(LocalCoord(kc - 1, 0), LocalCoord(kc - 1, 1), LocalCoord(kc - 1, 2)), v, 4)
        Next

        Dim nf(8), ndir As Integer, ph(3), vn(3), vx(3), vy(3), vz(3) As Single
        Dim area() As Double = {1, 2, 2, 1}    'ndir 1：ζ固定（2×1）、2：η固定（2×1）、3：ξ固定（1×1）
        For face = 1 To 6
            SurfaceCond(face, ndir, nf, ph)
            vx(1) = 0 : vy(1) = 0 : vz(1) = 0
            For j = 2 To 8 Step 2
                ' The mean of midside nodes 2, 4, 6 and 8, together with nodes 2 and 4, gives
                ' three points on the face for SurfaceVector.
                vx(1) += XE(nf(j)) / 4 : vy(1) += YE(nf(j)) / 4 : vz(1) += ZE(nf(j)) / 4
            Next
            vx(2) = XE(nf(2)) : vy(2) = YE(nf(2)) : vz(2) = ZE(nf(2)) : vx(3) = XE(nf(4)) : vy(3) = YE(nf(4)) : vz(3) = ZE(nf(4))
            SurfaceVector(vn, vx, vy, vz)
            ' vn(4 - ndir) is the component along the fixed local axis: Z for ndir 1, Y for ndir
            ' 2, X for ndir 3.
            Assert.Equal(If(face Mod 2 = 0, 1, -1), vn(4 - ndir), 6)   '外向き
            sum = 0
            For Each a In g
                For Each b In g
                    ' The two Gauss coordinates go to the free axes; the fixed one stays as
                    ' SurfaceCond set it in ph.
                    ph(If(ndir = 3, 2, 1)) = a : ph(If(ndir = 1, 2, 3)) = b
                    ShapeFunc(1, ph(1), ph(2), ph(3))
                    JacobElem2(1, 1, det, nf)
                    ' The weights are 8/9 at 0 and 5/9 at ±√0.6. Summing the length of column 4 -
                    ' ndir of RinvJ times these weights integrates the face area.
                    sum += Math.Sqrt(RinvJ(1, 4 - ndir) ^ 2 + RinvJ(2, 4 - ndir) ^ 2 + RinvJ(3, 4 - ndir) ^ 2) * If(a = 0, 8 / 9.0, 5 / 9.0) * If(b = 0, 8 / 9.0, 5 / 9.0)
                Next
            Next
            ' area(0) is never used. ξ-fixed faces are 1×1; the others are 2×1.
            Assert.Equal(area(ndir), sum, 5)
        Next

        ' Unit weight 9.8 over acceleration 9.8 gives density 1, so the 2×1×1 element's mass is 2.
        NumMat(1) = 1 : DataMat(1, 3) = 9.8F : AccGrav = 9.8F : CoeffM = 0
        NboundP = 0 : NboundS = 0 : NPvib = 0 : KindSolver = 0
        VibDataPrep()
        ' There are no restraints, so all 3×20 = 60 degrees of freedom are equations.
        Assert.Equal(60, Norder)
        sum = 0
        For k = 1 To 20
            ' Entries 3k-2 are the X terms, one per node, so their sum is the element mass.
            sum += RMmatrix(3 * k - 2)
        Next
        Assert.Equal(2, sum, 5)
    End Sub

    ''' <summary>
    ''' 座標位置荷重の要素検索：例題の梁の点 (0.6, 0.03, 0.07) は要素3の (ξ,η,ζ) = (-0.2,-0.4,0.4) で、Shape はその点の値。
    ''' 梁の外の点は ie = 0
    ''' </summary>
    <Fact>
    Public Sub ElemFAFindsTheElementOfAPoint()
        Dim ie As Integer, xi, eta, zeta As Single, x As Double
        Dfile2InputU(Path.Combine(Examples, "beam-struct.dat"))
        AxisCheck(1, Nelem, Rlenmax, AxisMax, AxisMin, Xdata, Ydata, Zdata)
        ' EpsL is 1E-05 of the longest model length.
        EpsL = Rlenmax * 0.00001F : CInc = 3 : CRed = 0.2F
        ' Element 3 spans x 0.5..0.75, so ξ = (0.6 - 0.625)/0.125 = -0.2. y and z span 0..0.1,
        ' giving η = (0.03 - 0.05)/0.05 = -0.4 and ζ = 0.4.
        ElemFA(ie, xi, eta, zeta, 0.6, 0.03, 0.07)
        Assert.Equal(3, ie)
        Assert.Equal(-0.2, xi, 5) : Assert.Equal(-0.4, eta, 5) : Assert.Equal(0.4, zeta, 5)
        For k = 1 To 20
            ' ElemFA leaves Shape at the found point, so interpolating the node X values gives
            ' back 0.6.
            x += Shape(k) * Xdata(NNelem(3, k))
        Next
        Assert.Equal(0.6, x, 6)
        ' x = 1.2 is past the beam end at 1, so no element is found.
        ElemFA(ie, xi, eta, zeta, 1.2, 0.05, 0.05)
        Assert.Equal(0, ie)
    End Sub

    ''' <summary>
    ''' スカイライン法の節点番号付け替え：番号を混ぜた例題の梁で、Kcomp は 1～Npoint の並べ替え、KRcomp はその逆で、
    ''' 返すバンド幅は新しい番号での値で元より狭い
    ''' </summary>
    <Fact>
    Public Sub NodeRenumberingIsAPermutation()
        Dim mb0, mb, mb2 As Integer
        Dfile2InputU(Path.Combine(Examples, "beam-struct.dat"))
        Dim x() As Single = Xdata.Clone(), y() As Single = Ydata.Clone(), z() As Single = Zdata.Clone()
        For i = 1 To Npoint     '節点 i を ((i-1)・23 mod 56)+1 番に付け替える
            ' 23 and 56 share no factor, so this is a permutation: 1→1, 2→24, 3→47, 4→14.
            ' Neighbouring nodes get far-apart numbers, which widens the band.
            Dim n As Integer = ((i - 1) * 23) Mod Npoint + 1
            Xdata(n) = x(i) : Ydata(n) = y(i) : Zdata(n) = z(i)
        Next
        For e = 1 To Nelem
            For k = 1 To 20
                ' Connectivity is remapped the same way as the coordinates, so the geometry is
                ' unchanged.
                NNelem(e, k) = ((NNelem(e, k) - 1) * 23) Mod Npoint + 1
            Next
        Next
        ' Without springs or dampers, only element connections set the band.
        Nspring = 0 : Ndamp = 0
        ' Kcomp starts as the identity so that BandWidth2 measures the scrambled numbering. x, y
        ' and z are resized for AxisValueTreat.
        ReDim Kcomp(Npoint), KRcomp(Npoint), x(Npoint), y(Npoint), z(Npoint)
        For i = 1 To Npoint
            Kcomp(i) = i
        Next
        AxisValueTreat(x, y, z)
        BandWidth2(mb0, Kcomp)
        PnumImproveNew(mb, mb0, x, y, z)
        ' Skip(1) drops the unused index 0 before checking that Kcomp holds each of 1..Npoint
        ' exactly once.
        Assert.Equal(Enumerable.Range(1, Npoint), Kcomp.Skip(1).OrderBy(Function(k) k))
        For i = 1 To Npoint
            Assert.Equal(i, KRcomp(Kcomp(i)))
        Next
        BandWidth2(mb2, Kcomp)
        ' The returned band must equal the band measured with the new Kcomp, and it must be
        ' narrower than mb0.
        Assert.Equal(mb2, mb)
        Assert.True(mb < mb0)
    End Sub

End Class
