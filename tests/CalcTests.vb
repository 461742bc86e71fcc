''' <summary>
''' 振動応答計算（FEM3VRCal3 の CG、ICCG と FEM3VRCal4 のスカイライン法）を、開始フォームから
''' プログラムと同じ順に開いて実行し、書かれた結果ファイルの値を確かめる。
''' 手計算と比べる小さなモデル（20節点要素1個）は、入力データ形式のままテストの中で書く。
''' </summary>
Public Class CalcTests

    Private Shared ReadOnly ExDir As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../examples"))
    Private Shared ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "FEM3VRCalcTests" & Diagnostics.Process.GetCurrentProcess().Id)

    '局所節点1～20の自然座標（構造データの節点番号＝局所節点番号）
    Private Shared ReadOnly Corner(,) As Integer = {
        {-1, -1, -1}, {1, -1, -1}, {1, 1, -1}, {-1, 1, -1}, {-1, -1, 1}, {1, -1, 1}, {1, 1, 1}, {-1, 1, 1},
        {0, -1, -1}, {1, 0, -1}, {0, 1, -1}, {-1, 0, -1}, {0, -1, 1}, {1, 0, 1}, {0, 1, 1}, {-1, 0, 1},
        {-1, -1, 0}, {1, -1, 0}, {1, 1, 0}, {-1, 1, 0}}

    ''' <summary>入力データファイルの内容（既定は荷重なし、ＭＫ型、一般応答）</summary>
    Private Class InputData
        Public KAnal, KindSLoad, KindVEqua, KindDamp, KindLvib, Kbfree As Integer
        Public Times As String = "0.001,0.0005,1,1", Freqs As String = "0,0,0,0"
        Public Lx As Single = 1, Mat As String = "1E+06, 0, 9.8", Damping As String = "0,0"
        Public Body As String = "0|0,0,-1|0|0|9.8"
        Public Struct As String = ""   '構造データ（空なら Lx×1×1 の要素1個を書く）
        Public BoundP, BoundS, Force, ForceA, Surf, Spring, Damp As New List(Of String)
        '反復法は右辺が0の方程式を解けない（0/0）ので、既定で節点25に小さな X 方向の振動外力を与える
        Public VibPoint As New List(Of String) From {"25, 1, 0, 0"}, VibData As New List(Of String) From {"0, 0.001", "1, 0.001"}

        '構造データ（Lx×1×1 の要素1個）と入力データを書き、入力データファイルのパスを返す
        Public Function Write(ByVal name As String) As String
            Dim s As New List(Of String) From {"＜＜3D構造データ＞＞", name, "要素の種類,0", "＜節点データ＞", "節点数,20", "節点番号、X座標、Y座標、Z座標"}
            For k = 0 To 19
                s.Add($"{k + 1}, {Lx * (Corner(k, 0) + 1) / 2}, {(Corner(k, 1) + 1) / 2}, {(Corner(k, 2) + 1) / 2}")
            Next
            s.AddRange({"＜要素データ＞", "要素数,1", "要素番号、材料番号、節点番号1～20", "1, 1, " & String.Join(", ", Enumerable.Range(1, 20)), "END"})
            Directory.CreateDirectory(WorkDir)
            If Struct = "" Then
                Struct = name & "-s.dat"
                File.WriteAllLines(Path.Combine(WorkDir, Struct), s)
            End If
            Dim t() As String = Times.Split(","c), q() As String = Freqs.Split(","c), b() As String = Body.Split("|"c)
            s = New List(Of String) From {"＜＜3D振動応答解析の入力データ＞＞", name, "構造データファイル," & Struct, "＜解析条件＞",
                "解析種類," & KAnal, "静荷重," & KindSLoad, "振動方程式," & KindVEqua, "減衰," & KindDamp, "振動外力," & KindLvib, "拘束の扱い," & Kbfree,
                "＜一般応答の条件＞", "計算打切り時間," & t(0), "計算時間間隔," & t(1), "振動外力時間間隔の倍率," & t(2), "出力時間間隔の倍率," & t(3),
                "＜周波数応答の条件＞", "振動数," & q(0), "１周期分割数," & q(1), "最大繰返し数," & q(2), "収束判定誤差比率," & q(3),
                "＜材料データ＞", "材料数,1", "材料番号、ヤング係数、ポアソン比、単位体積重量", "1, " & Mat,
                "＜減衰データ＞", "質量比例係数," & Damping.Split(","c)(0), "剛性比例係数," & Damping.Split(","c)(1)}
            Section(s, "＜節点境界条件＞", BoundP)
            Section(s, "＜面境界条件＞", BoundS)
            Section(s, "＜節点荷重＞", Force)
            Section(s, "＜座標位置荷重＞", ForceA)
            Section(s, "＜面荷重＞", Surf)
            s.AddRange({"＜物体力＞", "重力荷重," & b(0), "重力方向の倍率," & b(1), "回転軸," & b(2), "回転数," & b(3), "重力加速度," & b(4)})
            Section(s, "＜ばねデータ＞", Spring)
            Section(s, "＜ダンパーデータ＞", Damp)
            Section(s, "＜振動外力データ＞", VibPoint)
            If KAnal = 0 Then
                Section(s, "＜振動外力の時間データ＞", VibData)
            Else
                s.Add("＜振動外力の振幅データ＞") : s.Add("振幅、位相（度）") : s.AddRange(VibData)
            End If
            s.Add("END")
            File.WriteAllLines(Path.Combine(WorkDir, name & ".dat"), s)
            Return Path.Combine(WorkDir, name & ".dat")
        End Function

        Private Shared Sub Section(ByVal s As List(Of String), ByVal mark As String, ByVal rows As List(Of String))
            s.Add(mark) : s.Add("件数," & rows.Count) : s.Add("項目") : s.AddRange(rows)
        End Sub
    End Class

    '開始フォームで入力データファイル f を解法 solver（0:CG 1:ICCG 2:スカイライン）で計算し、結果ファイルの行を返す
    Private Shared Function RunMain(ByVal f As String, ByVal solver As Integer) As String()
        Dim fm As New FEM3VRMain
        KindBatch = 1 : Kfinish = 0
        fm.Show()
        fm.TextBox1.Text = f
        fm.ComboBox1.SelectedIndex = solver
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 500}
        AddHandler tm.Tick, Sub()
                                For Each f2 As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                    File.AppendAllText("/tmp/calc-dbg.txt", f2.GetType().Name & ":" & f2.Text & ":" & String.Join("|", f2.Controls.Cast(Of Control)().Select(Function(c) c.Text)) & ":" & String.Join("|", f2.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) x.Name & "=" & CStr(x.GetValue(f2)))) & vbLf)
                                    If f2.GetType().Namespace <> "FEM3VibRes" Then f2.Close()
                                Next
                            End Sub
        tm.Start()
        AddHandler Application.ThreadException, Sub(o, ev) File.AppendAllText("/tmp/calc-dbg.txt", "EXC " & ev.Exception.ToString() & vbLf)
        fm.Button2.PerformClick()
        tm.Stop()
        fm.Close()
        Assert.Equal(1, Kfinish)
        Return File.ReadAllLines(Path.ChangeExtension(f, ".rep"))
    End Function

    '最大値表の項目 name（δX など）の最大値と時間
    Private Shared Function MaxValue(ByVal rep() As String, ByVal name As String, Optional ByRef t As Single = 0) As Single
        Dim k As Integer = Array.IndexOf(rep, "＜最大値データ＞")
        Assert.True(k > 0, "最大値表がない")
        For k = k To rep.Length - 1
            If rep(k).StartsWith(name & ",") Then
                t = CSng(rep(k).Split(","c)(3))
                Return CSng(rep(k).Split(","c)(1))
            End If
        Next k
        Throw New Xunit.Sdk.XunitException(name & " がない")
    End Function

    '最初の出力ステップの節点 node の変位（X、Y、Z）
    Private Shared Function FirstDisp(ByVal rep() As String, ByVal node As Integer) As Single()
        Dim a() As String = rep(Array.IndexOf(rep, "＜変位データ＞") + 1 + node).Split(","c)
        Assert.Equal(node, CInt(a(1)))
        Return {CSng(a(2)), CSng(a(3)), CSng(a(4))}
    End Function

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub Examples(ByVal solver As Integer)
        Dim s As String = ""
        Directory.CreateDirectory(WorkDir)
        For Each f In {"beam-struct.dat", "beam-time.dat", "beam-freq.dat"}
            File.Copy(Path.Combine(ExDir, f), Path.Combine(WorkDir, f), True)
        Next
        For Each f In {"beam-time.dat", "beam-freq.dat"}
            Dim rep() As String = RunMain(Path.Combine(WorkDir, f), solver)
            s &= f & " " & solver & " dz=" & MaxValue(rep, "δZ") & " dx=" & MaxValue(rep, "δX") & " lines=" & rep.Length & vbLf
        Next
        File.AppendAllText("/tmp/calc-ex.txt", s)
    End Sub

    ''' <summary>
    ''' 静荷重（KindSLoad 1）の手計算：1×1×1 の剛な要素（E 1e9）を X、Y 拘束し、節点1の Z ばね k だけで支える。
    ''' 自重 W、上面の面圧 p・A、座標位置荷重 F はどれも全節点の δZ = -荷重/k になる
    ''' </summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub StaticLoadsGiveTheirResultants(ByVal solver As Integer)
        Dim d As New InputData With {.KindSLoad = 1}
        For face = 3 To 6
            d.BoundS.Add($"1, {face}, 1, 1, 0, 0, 0, 0")
        Next
        d.Spring.Add("1, 0, 0, 0, 40, 0, 0, 0")
        d.Body = "1|0,0,-1|0|0|9.8"        '自重 9.8
        d.Surf.Add("1, 2, 10")             '上面（ζ=+1）の面圧 10
        d.ForceA.Add("0.3, 0.6, 0.2, 0, 0, -20")
        d.Mat = "100, 0, 9.8"
        Dim rep() As String = RunMain(d.Write("static"), solver)
        Assert.Equal(-(9.8 + 10 + 20) / 40, FirstDisp(rep, 1)(2), 4)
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
        File.Copy(Path.Combine(ExDir, "beam-struct.dat"), Path.Combine(WorkDir, "beam-struct.dat"), True)
        Dim d As New InputData With {.KindSLoad = 1, .Struct = "beam-struct.dat", .Mat = "2E+11, 0, 77000"}
        d.BoundS.Add("1, 5, 1, 1, 1, 0, 0, 0")
        d.Surf.Add("4, 6, -1E+06")
        Assert.Equal(0.000005, FirstDisp(RunMain(d.Write("bar-p"), solver), 49)(0), 9)
        d.Surf.Clear()
        d.BoundS.Add("4, 6, 1, 0, 0, 0.001, 0, 0")
        Assert.Equal(0.0005, FirstDisp(RunMain(d.Write("bar-d"), solver), 25)(0), 7)
        d.BoundS.Clear()
        For e = 1 To 4
            For face = 3 To 6
                d.BoundS.Add($"{e}, {face}, 0, 1, 1, 0, 0, 0")
            Next
        Next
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
        Dim d As New InputData With {.KindSLoad = 1, .Mat = "1E-06, 0, 9.8", .Times = "0.02,0.01,1,1"}
        For k = 1 To 20
            If k > 8 Then d.BoundP.Add($"{k}, 1, 1, 1, 0, 0, 0") Else d.Spring.Add($"{k}, 0, 1, 1, 1, 0, 0, 0")
        Next
        d.Spring.Add("7, 1, 3, 0, 0, 0, 0, 0")
        d.Force.Add("7, 1, 0, 0")
        d.VibPoint(0) = "7, 0, 1, 0"
        Dim rep() As String = RunMain(d.Write("spring"), solver)
        Dim u7() As Single = FirstDisp(rep, 7), u1() As Single = FirstDisp(rep, 1)
        Dim want() As Double = {6 / 7, -1 / 7, -1 / 7, 1 / 7, 1 / 7, 1 / 7}, got() As Single = {u7(0), u7(1), u7(2), u1(0), u1(1), u1(2)}
        File.AppendAllText("/tmp/calc-dbg.txt", "S" & solver & " " & String.Join(" ", got) & vbLf)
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
        Const m As Double = 7 / 248.0, w As Double = 2 * Math.PI * 0.4, c As Double = 0.18621
        Dim k0 As Double = m * 4 * Math.PI ^ 2
        Dim d As New InputData With {.KAnal = 1, .KindVEqua = 1, .KindDamp = 1, .Mat = "1E-06, 0, 9.8", .Freqs = "0.4,40,40,0.001"}
        For k = 1 To 20
            If k > 8 Then d.BoundP.Add($"{k}, 1, 1, 1, 0, 0, 0") Else d.Spring.Add($"{k}, 0, {k0}, {k0}, {k0}, 0, 0, 0")
        Next
        d.Damp.Add($"7, 1, 0, 0, 0, {c}")
        d.VibPoint(0) = "7, 1, 1, 1"
        d.VibData.Clear()
        d.VibData.AddRange({"0.57735, 0", "0.57735, 0", "0.57735, 0"})
        Dim rep() As String = RunMain(d.Write("damper"), solver)
        Assert.Equal(m, RMmatrix(1), 6)
        Dim a As Double = k0 - m * w * w, b As Double = 2 * c * w
        Dim re As Double = 1 / a + a / (a * a + b * b), im As Double = -b / (a * a + b * b)
        File.AppendAllText("/tmp/calc-dbg.txt", "D" & solver & " " & MaxValue(rep, "δX") & " " & Math.Sqrt(re * re + im * im) / 2 & vbLf)
        Assert.Equal(Math.Sqrt((re * re + im * im) / 12), Math.Abs(MaxValue(rep, "δX")), 3)
    End Sub

    <Fact>
    Public Sub Scratch()
        Dim d As New InputData With {.Mat = "1E-06, 0, 9.8"}
        DfileInputU(d.Write("mass")) : Dfile2InputU(Path.Combine(WorkDir, "mass-s.dat"))
        KindSolver = 0 : VibDataPrep()
        File.AppendAllText("/tmp/calc-dbg.txt", String.Join(" ", RMmatrix) & vbLf)
    End Sub

End Class
