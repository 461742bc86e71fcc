'テストから Friend のコントロールを使えるようにする（.vbproj の InternalsVisibleTo は GenerateAssemblyInfo=false では生成されない）
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("FEM3VibRes.Tests")>
''' <summary>
''' 20節点固体要素（KindElem 0）の形状関数、ヤコビアン、要素面、座標位置の要素検索、
''' ガウス点から節点への応力外挿、スカイライン法の節点番号付け替え、振動計算の準備。
''' </summary>
Public Module FEM3VRElem

    '局所節点の自然座標（行：局所節点1～20、列：ξ、η、ζ）
    Private ReadOnly NodeCoord(,) As Integer = {{0, 0, 0},
        {-1, -1, -1}, {1, -1, -1}, {1, 1, -1}, {-1, 1, -1}, {-1, -1, 1}, {1, -1, 1}, {1, 1, 1}, {-1, 1, 1},
        {0, -1, -1}, {1, 0, -1}, {0, 1, -1}, {-1, 0, -1}, {0, -1, 1}, {1, 0, 1}, {0, 1, 1}, {-1, 0, 1},
        {-1, -1, 0}, {1, -1, 0}, {1, 1, 0}, {-1, 1, 0}}
    '形状関数の局所座標微分 DShape(m, k) = ∂N_k/∂ξ_m（m=1:ξ 2:η 3:ζ）と、ヤコビ行列 Jm(ξ_m, x_j)
    Private DShape(3, 20), Jm(3, 3) As Double

    ''' <summary>
    ''' 20節点セレンディピティ要素の形状関数を点（ξ,η,ζ）で Shape(1～20) に、局所座標微分を DShape に求める
    ''' </summary>
    Public Sub ShapeFunc(ByVal kind As Integer, ByVal xi As Double, ByVal eta As Double, ByVal zeta As Double)
        Dim p() As Double = {0, xi, eta, zeta}
        Dim w(3), dw(3), g, r As Double
        Dim k, m, m0 As Integer
        For k = 1 To 20
            m0 = 0 'm0：中間節点で座標が0の方向（角節点なら0）
            For m = 1 To 3
                w(m) = 1 + NodeCoord(k, m - 1) * p(m) : dw(m) = NodeCoord(k, m - 1)
                If NodeCoord(k, m - 1) = 0 Then m0 = m : w(m) = 1 - p(m) * p(m) : dw(m) = -2 * p(m)
            Next m
            g = w(1) + w(2) + w(3) - 5 '角節点の ξξi+ηηi+ζζi-2
            If m0 = 0 Then
                Shape(k) = 0.125 * w(1) * w(2) * w(3) * g
            Else
                Shape(k) = 0.25 * w(1) * w(2) * w(3)
            End If
            For m = 1 To 3
                r = dw(m) * w(m Mod 3 + 1) * w((m + 1) Mod 3 + 1)
                If m0 = 0 Then
                    DShape(m, k) = 0.125 * r * (g + w(m))
                Else
                    DShape(m, k) = 0.25 * r
                End If
            Next m
        Next k
    End Sub

    '直前の ShapeFunc の点で、XE、YE、ZE からヤコビ行列 Jm、その余因子行列 RinvJ（= detJ・J⁻¹）と det を求める
    Private Sub JacobMat(ByRef det As Double)
        Dim k, m, j, m1, m2, j1, j2 As Integer
        For m = 1 To 3
            Jm(m, 1) = 0.0 : Jm(m, 2) = 0.0 : Jm(m, 3) = 0.0
            For k = 1 To 20
                Jm(m, 1) += DShape(m, k) * XE(k) : Jm(m, 2) += DShape(m, k) * YE(k) : Jm(m, 3) += DShape(m, k) * ZE(k)
            Next k
        Next m
        For m = 1 To 3 '第m列は m 以外の2行の外積
            m1 = m Mod 3 + 1 : m2 = m1 Mod 3 + 1
            For j = 1 To 3
                j1 = j Mod 3 + 1 : j2 = j1 Mod 3 + 1
                RinvJ(j, m) = Jm(m1, j1) * Jm(m2, j2) - Jm(m1, j2) * Jm(m2, j1)
            Next j
        Next m
        det = Jm(1, 1) * RinvJ(1, 1) + Jm(1, 2) * RinvJ(2, 1) + Jm(1, 3) * RinvJ(3, 1)
    End Sub

    ''' <summary>
    ''' 要素 ie（XE、YE、ZE 設定済）の ShapeFunc の点で det J と全体座標微分 Dx、Dy、Dz を求める。
    ''' kind≠0 ならガウス点 kp の全体座標 XG、YG、ZG も求める
    ''' </summary>
    Public Sub JacobElem(ByVal ie As Integer, ByVal kind As Integer, ByVal kp As Integer, ByRef det As Double)
        Dim k, m As Integer
        JacobMat(det)
        If det <= 0.0 Then
            MsgBox("要素" + Str(ie) + " のヤコビアンが0以下です！" + vbCrLf + "節点の並びを確認してください。", , "データエラー")
            End
        End If
        For k = 1 To 20
            Dx(k) = 0.0 : Dy(k) = 0.0 : Dz(k) = 0.0
            For m = 1 To 3
                Dx(k) += RinvJ(1, m) * DShape(m, k) / det
                Dy(k) += RinvJ(2, m) * DShape(m, k) / det
                Dz(k) += RinvJ(3, m) * DShape(m, k) / det
            Next m
        Next k
        If kind <> 0 Then
            XG(kp) = 0.0 : YG(kp) = 0.0 : ZG(kp) = 0.0
            For k = 1 To 20
                XG(kp) += Shape(k) * XE(k) : YG(kp) += Shape(k) * YE(k) : ZG(kp) += Shape(k) * ZE(k)
            Next k
        End If
    End Sub

    ''' <summary>
    ''' 要素面上の点で RinvJ = detJ・J⁻¹ を求める。第 m 列の長さが ξ_m 一定の面の面積要素になる
    ''' </summary>
    Public Sub JacobElem2(ByVal ie As Integer, ByVal kp As Integer, ByRef det As Double, ByVal nf() As Integer)
        JacobMat(det)
    End Sub

    ''' <summary>
    ''' 面番号 face（1～6）の固定座標の方向 ndir（1:ζ固定 2:η固定 3:ξ固定）、その値 ph（±1）、
    ''' 面の8節点の局所節点番号 nf（角節点から周上の順、外から見て反時計回り）
    ''' </summary>
    Public Sub SurfaceCond(ByVal face As Integer, ByRef ndir As Integer, ByVal nf() As Integer, ByVal ph() As Single)
        Dim j As Integer
        ndir = (face + 1) \ 2
        ph(4 - ndir) = IIf(face Mod 2 = 0, 1.0!, -1.0!)
        For j = 1 To 8
            nf(j) = FaceNodeTable(face - 1, j - 1)
        Next j
    End Sub

    ''' <summary>要素 ie の面 face の8節点の全体節点番号を周上の順に nodes(1～8) へ</summary>
    Public Sub SurfaceSet(ByVal ie As Integer, ByVal face As Integer, ByVal nodes() As Integer)
        Dim j As Integer
        For j = 1 To 8
            nodes(j) = NNelem(ie, FaceNodeTable(face - 1, j - 1))
        Next j
    End Sub

    '面の局所節点番号（行：面番号1～6、列：周上の順）
    Private ReadOnly FaceNodeTable(,) As Integer = {
        {1, 12, 4, 11, 3, 10, 2, 9},
        {5, 13, 6, 14, 7, 15, 8, 16},
        {1, 9, 2, 18, 6, 13, 5, 17},
        {4, 20, 8, 15, 7, 19, 3, 11},
        {1, 17, 5, 16, 8, 20, 4, 12},
        {2, 10, 3, 19, 7, 14, 6, 18}}

    ''' <summary>点1→点2 と点1→点3 の外積の単位ベクトル vn（各点の座標は vx、vy、vz の添字1～3）</summary>
    Public Sub SurfaceVector(ByVal vn() As Single, ByVal vx() As Single, ByVal vy() As Single, ByVal vz() As Single)
        Dim a(3), b(3), r As Double
        Dim j, j1, j2 As Integer
        a(1) = vx(2) - vx(1) : a(2) = vy(2) - vy(1) : a(3) = vz(2) - vz(1)
        b(1) = vx(3) - vx(1) : b(2) = vy(3) - vy(1) : b(3) = vz(3) - vz(1)
        r = Math.Sqrt((a(2) * b(3) - a(3) * b(2)) ^ 2 + (a(3) * b(1) - a(1) * b(3)) ^ 2 + (a(1) * b(2) - a(2) * b(1)) ^ 2)
        For j = 1 To 3
            j1 = j Mod 3 + 1 : j2 = j1 Mod 3 + 1
            vn(j) = CSng((a(j1) * b(j2) - a(j2) * b(j1)) / r)
        Next j
    End Sub

    ''' <summary>点 a から点 b への方向余弦 c（長さ0なら0）</summary>
    Public Sub CosCalc2(ByVal a() As Single, ByVal b() As Single, ByVal c() As Single)
        Dim j As Integer, r As Double
        r = Math.Sqrt((b(1) - a(1)) ^ 2 + (b(2) - a(2)) ^ 2 + (b(3) - a(3)) ^ 2)
        For j = 1 To 3
            c(j) = 0.0
            If r > 0.0 Then c(j) = CSng((b(j) - a(j)) / r)
        Next j
    End Sub

    ''' <summary>
    ''' 点（x,y,z）を含む要素 ie と自然座標（ξ,η,ζ）をニュートン法で求め、Shape をその点の値にして返す。
    ''' 残差の距離が EpsL 以下で収束、自然座標の絶対値が CInc を越えたらその要素の外、
    ''' 残差が増えたら歩幅を CRed 倍に縮める。どの要素にもなければ ie = 0
    ''' </summary>
    Public Sub ElemFA(ByRef ie As Integer, ByRef xi As Single, ByRef eta As Single, ByRef zeta As Single, ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Dim je, k, m, it As Integer
        Dim p(3), pb(3), r(3), det, rn, rnb As Double
        For je = 1 To Nelem
            For k = 1 To 20
                m = NNelem(je, k) : XE(k) = Xdata(m) : YE(k) = Ydata(m) : ZE(k) = Zdata(m)
            Next k
            If Not (InBox(x, XE) And InBox(y, YE) And InBox(z, ZE)) Then Continue For
            p(1) = 0.0 : p(2) = 0.0 : p(3) = 0.0 : rnb = 0.0
            For it = 1 To 50
                ShapeFunc(1, p(1), p(2), p(3))
                r(1) = x : r(2) = y : r(3) = z
                For k = 1 To 20
                    r(1) -= Shape(k) * XE(k) : r(2) -= Shape(k) * YE(k) : r(3) -= Shape(k) * ZE(k)
                Next k
                rn = Math.Sqrt(r(1) ^ 2 + r(2) ^ 2 + r(3) ^ 2)
                If it > 1 And rn > rnb Then '残差が増えたら歩幅を縮める
                    For m = 1 To 3 : p(m) = pb(m) + CRed * (p(m) - pb(m)) : Next m
                    Continue For
                End If
                If rn <= EpsL Then
                    If Math.Abs(p(1)) <= 1.0001 And Math.Abs(p(2)) <= 1.0001 And Math.Abs(p(3)) <= 1.0001 Then
                        ie = je : xi = CSng(p(1)) : eta = CSng(p(2)) : zeta = CSng(p(3))
                        Exit Sub
                    End If
                    Exit For
                End If
                JacobMat(det)
                If det <= 0.0 Then Exit For
                rnb = rn
                For m = 1 To 3 '⊿ξ = J⁻ᵀ・残差
                    pb(m) = p(m)
                    p(m) += (RinvJ(1, m) * r(1) + RinvJ(2, m) * r(2) + RinvJ(3, m) * r(3)) / det
                Next m
                If Math.Abs(p(1)) > CInc Or Math.Abs(p(2)) > CInc Or Math.Abs(p(3)) > CInc Then Exit For
            Next it
        Next je
        ie = 0
    End Sub

    '値 v が要素節点座標 c(1～20) の範囲（±EpsL）にあるか
    Private Function InBox(ByVal v As Single, ByVal c() As Double) As Boolean
        Dim k As Integer, cmin, cmax As Double
        cmin = c(1) : cmax = c(1)
        For k = 2 To 20
            cmin = Math.Min(cmin, c(k)) : cmax = Math.Max(cmax, c(k))
        Next k
        InBox = v >= cmin - EpsL And v <= cmax + EpsL
    End Function

    ''' <summary>
    ''' 27ガウス点の値から20節点の値への外挿行列 t(節点, ガウス点)。3方向とも3点ラグランジュ補間の積で、各行の和は1
    ''' </summary>
    Public Sub TrSet(ByVal t(,) As Single)
        Dim kc, i, j, k, kk As Integer
        For kc = 1 To 20
            kk = 0
            For i = 1 To 3
                For j = 1 To 3
                    For k = 1 To 3
                        kk += 1
                        t(kc, kk) = CSng(Lagr3(i, NodeCoord(kc, 0)) * Lagr3(j, NodeCoord(kc, 1)) * Lagr3(k, NodeCoord(kc, 2)))
                    Next k
                Next j
            Next i
        Next kc
    End Sub

    'ガウス点 -√0.6、0、+√0.6 を通る i 番目のラグランジュ多項式の s での値
    Private Function Lagr3(ByVal i As Integer, ByVal s As Double) As Double
        Dim n As Integer, a As Double
        a = Math.Sqrt(0.6) : Lagr3 = 1.0
        For n = 1 To 3
            If n <> i Then Lagr3 *= (s - (n - 2) * a) / ((i - n) * a)
        Next n
    End Function

    ''' <summary>
    ''' 要素 ie1～ie2 の節点の座標範囲 amax、amin と、その対角線の長さ rlen（評価長）。KdrawElem は見ない
    ''' </summary>
    Public Sub AxisCheck(ByVal ie1 As Integer, ByVal ie2 As Integer, ByRef rlen As Single, ByVal amax() As Single, ByVal amin() As Single, ByVal x() As Single, ByVal y() As Single, ByVal z() As Single)
        Dim ie, k, ip, j As Integer
        Dim v(3) As Single
        For j = 1 To 3
            amax(j) = -1.0E+30
            amin(j) = 1.0E+30
        Next j
        For ie = ie1 To ie2
            For k = 1 To 20
                ip = NNelem(ie, k)
                v(1) = x(ip) : v(2) = y(ip) : v(3) = z(ip)
                For j = 1 To 3
                    If v(j) > amax(j) Then amax(j) = v(j)
                    If v(j) < amin(j) Then amin(j) = v(j)
                Next j
            Next k
        Next ie
        rlen = Math.Sqrt((amax(1) - amin(1)) ^ 2 + (amax(2) - amin(2)) ^ 2 + (amax(3) - amin(3)) ^ 2)
    End Sub

    ''' <summary>節点番号付け替えの並べ替えキー（節点の座標）</summary>
    Public Sub AxisValueTreat(ByVal a() As Single, ByVal b() As Single, ByVal c() As Single)
        Dim i As Integer
        For i = 1 To Npoint
            a(i) = Xdata(i) : b(i) = Ydata(i) : c(i) = Zdata(i)
        Next i
    End Sub

    ''' <summary>
    ''' 節点番号 kc（元番号→新番号）での方程式単位のハーフバンド幅 Ndim・(節点番号差の最大+1)。
    ''' 要素、2節点ばね、2節点ダンパーの結合を含む
    ''' </summary>
    Public Sub BandWidth2(ByRef mb As Integer, ByVal kc() As Integer)
        Dim ie, k, j, n1, n2, nd As Integer
        nd = 0
        For ie = 1 To Nelem
            n1 = kc(NNelem(ie, 1)) : n2 = n1
            For k = 2 To 20
                n1 = Math.Min(n1, kc(NNelem(ie, k))) : n2 = Math.Max(n2, kc(NNelem(ie, k)))
            Next k
            nd = Math.Max(nd, n2 - n1)
        Next ie
        For j = 1 To Nspring
            If KPspring(j, 2) > 0 Then nd = Math.Max(nd, Math.Abs(kc(KPspring(j, 1)) - kc(KPspring(j, 2))))
        Next j
        For j = 1 To Ndamp
            If KPdamp(j, 2) > 0 Then nd = Math.Max(nd, Math.Abs(kc(KPdamp(j, 1)) - kc(KPdamp(j, 2))))
        Next j
        mb = Ndim * (nd + 1)
    End Sub

    ''' <summary>
    ''' 座標の範囲が最も長い軸の方向に節点を並べ直し、バンド幅が mbold より小さくなれば採用する。
    ''' Kcomp（元番号→新番号）と KRcomp（新番号→元番号）を必ず設定し、採用した番号のバンド幅を mbnew に返す
    ''' </summary>
    Public Sub PnumImproveNew(ByRef mbnew As Integer, ByVal mbold As Integer, ByVal a() As Single, ByVal b() As Single, ByVal c() As Single)
        Dim i, mb As Integer
        Dim key(Npoint), ax() As Single, ord(Npoint), kn(Npoint) As Integer
        ax = a
        If Spread(b) > Spread(ax) Then ax = b
        If Spread(c) > Spread(ax) Then ax = c
        For i = 1 To Npoint
            key(i) = ax(i) : ord(i) = i
        Next i
        Array.Sort(key, ord, 1, Npoint)
        For i = 1 To Npoint
            kn(ord(i)) = i
        Next i
        BandWidth2(mb, kn)
        If mb >= mbold Then '改善しなければ元の番号
            mb = mbold
            For i = 1 To Npoint : kn(i) = i : Next i
        End If
        mbnew = mb
        For i = 1 To Npoint
            Kcomp(i) = kn(i) : KRcomp(kn(i)) = i
        Next i
    End Sub

    '節点座標の範囲の長さ
    Private Function Spread(ByVal v() As Single) As Single
        Dim i As Integer, vmin, vmax As Single
        vmin = v(1) : vmax = v(1)
        For i = 2 To Npoint
            vmin = Math.Min(vmin, v(i)) : vmax = Math.Max(vmax, v(i))
        Next i
        Spread = vmax - vmin
    End Function

    ''' <summary>
    ''' 振動計算の準備：NLvib、Norder、RMmatrix、Cmatrix（計算フォームを開く前に、KindSolver を決めてから呼ぶ）。
    ''' 節点と面の境界条件で拘束された（節点、方向）は動的な系から除く（KindSolver 2 で Kboundfree≠0 なら除かない）。
    ''' 質量は単位体積重量/AccGrav の要素質量を、GLoadSet の重力と同じく Σ w・N² の比で節点に集中させる。
    ''' Cmatrix は質量比例 CoeffM・M（KindDamp 1 の場合に使う）
    ''' </summary>
    Public Sub VibDataPrep()
        Dim i, j, d, k, ie, n, ig, jg, kg As Integer
        Dim fix(Ndim * Npoint), nodes(8) As Integer
        Dim wm(Npoint), gh(20), det, w, tm, sm As Double
        Dim g() As Double = {0.0, -0.7745967, 0.0, 0.7745967}, wg() As Double = {0.0, 0.5555556, 0.8888889, 0.5555556}
        NLvib = 0
        For i = 1 To NPvib
            For d = 1 To Ndim
                If JLoadVib(i, d) > 0 Then NLvib += 1
            Next d
        Next i
        If KindSolver < 2 Or Kboundfree = 0 Then
            For j = 1 To NboundP
                For d = 1 To Ndim
                    If JdirectP(j, d) > 0 Then fix(Ndim * (NrestP(j) - 1) + d) = 1
                Next d
            Next j
            For j = 1 To NboundS
                SurfaceSet(KBsurf(j, 1), KBsurf(j, 2), nodes)
                For k = 1 To 8
                    For d = 1 To Ndim
                        If JdirectS(j, d) > 0 Then fix(Ndim * (nodes(k) - 1) + d) = 1
                    Next d
                Next k
            Next j
        End If
        For ie = 1 To Nelem
            For k = 1 To 20
                n = NNelem(ie, k) : XE(k) = Xdata(n) : YE(k) = Ydata(n) : ZE(k) = Zdata(n) : gh(k) = 0.0
            Next k
            tm = 0.0 : sm = 0.0
            For ig = 1 To 3
                For jg = 1 To 3
                    For kg = 1 To 3
                        ShapeFunc(1, g(ig), g(jg), g(kg))
                        JacobElem(ie, 0, 0, det)
                        w = det * wg(ig) * wg(jg) * wg(kg) * DataMat(NumMat(ie), 3) / AccGrav
                        tm += w
                        For k = 1 To 20
                            gh(k) += w * Shape(k) * Shape(k) : sm += w * Shape(k) * Shape(k)
                        Next k
                    Next kg
                Next jg
            Next ig
            For k = 1 To 20
                wm(NNelem(ie, k)) += gh(k) * tm / sm
            Next k
        Next ie
        Norder = 0
        For i = 1 To Ndim * Npoint
            If fix(i) = 0 Then Norder += 1
        Next i
        ReDim RMmatrix(Norder), Cmatrix(Norder)
        n = 0
        For i = 1 To Npoint
            For d = 1 To Ndim
                If fix(Ndim * (i - 1) + d) = 0 Then
                    n += 1 : RMmatrix(n) = CSng(wm(i)) : Cmatrix(n) = CoeffM * RMmatrix(n)
                End If
            Next d
        Next i
    End Sub

End Module
