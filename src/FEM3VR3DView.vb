''' <summary>
''' 3D作画ルーチン：座標変換、透視投影、画面座標、隠面処理の面リスト、マウス矩形の要素検索、回転。
''' フォームのコントロールには触れず、引数と共有変数だけを使う。
''' 座標系：モデル座標（中心化・回転後、Z上向き）、視点座標（Xview=X、Yview=Z、Zview=Y+Rlenmodel）、
''' 視点は視点座標の (0, Eyeh, 0)、すなわちモデル座標の (0, -Rlenmodel, Eyeh) でモデル中心を見る。
''' KSelem(ne, f)：0 内面または非表示、1 外面、2 外面で視点に向く面。
''' </summary>
Public Module FEM3VR3DView
    'DrawScale が決める投影座標→画素の変換（XYCalc と MouseCalc が使う）
    Dim ScaleS, OffXS, OffYS, XminS, YminS As Single

    ''' <summary>表示要素（KdrawElem > 0）の節点の投影座標 xs、ys の範囲</summary>
    Public Sub AxisCheckS(ByVal k1 As Integer, ByVal k2 As Integer, ByRef xmin As Single, ByRef xmax As Single, ByRef ymin As Single, ByRef ymax As Single, ByVal xs() As Single, ByVal ys() As Single)
        Dim ne, k, ip As Integer
        ' When no element in k1..k2 is visible, the four results keep these ±1E30 starting values.
        xmin = 1.0E+30 : xmax = -1.0E+30 : ymin = 1.0E+30 : ymax = -1.0E+30
        For ne = k1 To k2
            If KdrawElem(ne) > 0 Then
                For k = 1 To 20
                    ip = NNelem(ne, k)
                    If xs(ip) < xmin Then xmin = xs(ip)
                    If xs(ip) > xmax Then xmax = xs(ip)
                    If ys(ip) < ymin Then ymin = ys(ip)
                    If ys(ip) > ymax Then ymax = ys(ip)
                Next k
            End If
        Next ne
    End Sub

    ''' <summary>節点 1～n の座標に TransMat（tm があれば tm）を掛ける（その場で置換え）</summary>
    Public Sub ModelTrans(ByVal n As Integer, ByVal x() As Single, ByVal y() As Single, ByVal z() As Single, Optional ByVal tm(,) As Single = Nothing)
        Dim ip As Integer
        Dim xa, ya, za As Single
        ' With no matrix argument the shared TransMat is used, so callers that pass nothing
        ' transform by the current model rotation.
        If tm Is Nothing Then tm = TransMat
        For ip = 1 To n
            ' The old values are copied first because x(ip) is overwritten before y(ip) and z(ip)
            ' are computed from it. Row 4 of tm is never read, so the matrix acts as a 3×3 linear
            ' part plus the translation in column 4.
            xa = x(ip) : ya = y(ip) : za = z(ip)
            x(ip) = tm(1, 1) * xa + tm(1, 2) * ya + tm(1, 3) * za + tm(1, 4)
            y(ip) = tm(2, 1) * xa + tm(2, 2) * ya + tm(2, 3) * za + tm(2, 4)
            z(ip) = tm(3, 1) * xa + tm(3, 2) * ya + tm(3, 3) * za + tm(3, 4)
        Next ip
    End Sub

    ''' <summary>モデル座標から視点座標へ（奥行きを rlenb だけ後ろへ）</summary>
    Public Sub CoordiChange(ByVal rlenb As Single)
        Dim ip As Integer
        For ip = 1 To Npoint
            Xview(ip) = Xmodel(ip)
            ' Model Z (up) becomes view Y and model Y becomes depth, shifted by rlenb. For
            ' example, model (1, 2, 3) with rlenb = 10 gives view (1, 3, 12).
            Yview(ip) = Zmodel(ip)
            Zview(ip) = Ymodel(ip) + rlenb
        Next ip
    End Sub

    ''' <summary>
    ''' 透視投影：視点 (0, Eyeh, 0) から視線をモデル中心 (0, 0, Rlenmodel) へ向けた画面へ投影する。
    ''' 表示要素の節点だけ計算する（"2" の配列でも使うので引数の配列を使う）。
    ''' </summary>
    Public Sub PerspecCalc(ByVal k1 As Integer, ByVal k2 As Integer, ByVal rscr As Single, ByVal xv() As Single, ByVal yv() As Single, ByVal zv() As Single, ByVal xs() As Single, ByVal ys() As Single)
        Dim ne, k, ip As Integer
        Dim rl, c, s, dh, dz As Single
        ' c and s are the cosine and sine of the downward tilt of the line of sight, whose unit
        ' direction is (0, -Eyeh, Rlenmodel)/rl. rl is 0 only when both are 0, and then c = 1, s =
        ' 0 keeps the view untilted.
        rl = Math.Sqrt(Eyeh ^ 2 + Rlenmodel ^ 2)
        c = 1 : s = 0
        If rl > 0 Then c = Rlenmodel / rl : s = Eyeh / rl
        For ne = k1 To k2
            If KdrawElem(ne) > 0 Then
                For k = 1 To 20
                    ip = NNelem(ne, k)
                    dh = yv(ip) - Eyeh
                    '視線方向の奥行き（視点の後ろに回る点は止める）
                    dz = c * zv(ip) - s * dh
                    ' Clamping keeps the divisor positive. Points at or behind the eye then
                    ' neither divide by zero nor flip to the opposite side; they are thrown far
                    ' from the centre instead.
                    If dz < 0.001 * rscr Then dz = 0.001 * rscr
                    xs(ip) = rscr * xv(ip) / dz
                    ' The vertical screen coordinate is the component along (0, c, s), which is
                    ' perpendicular to the sight line within the view's Y–Z plane.
                    ys(ip) = rscr * (c * dh + s * zv(ip)) / dz
                Next k
            End If
        Next ne
    End Sub

    ''' <summary>X、Y、Z軸回りの回転（度）の変換行列 t = Rz・Ry・Rx（物体を回す向き）</summary>
    Public Sub TmatrixCalD(ByVal ax As Single, ByVal ay As Single, ByVal az As Single, ByVal t(,) As Single)
        Dim cx, sx, cy, sy, cz, sz As Double
        Dim i As Integer
        cx = Math.Cos(ax * Math.PI / 180) : sx = Math.Sin(ax * Math.PI / 180)
        cy = Math.Cos(ay * Math.PI / 180) : sy = Math.Sin(ay * Math.PI / 180)
        cz = Math.Cos(az * Math.PI / 180) : sz = Math.Sin(az * Math.PI / 180)
        ' These are the entries of Rz·Ry·Rx multiplied out. Applied to a column vector, the X
        ' rotation acts first and the Z rotation last. The fourth row and column are set to those
        ' of the identity, so there is no translation.
        t(1, 1) = cz * cy : t(1, 2) = cz * sy * sx - sz * cx : t(1, 3) = cz * sy * cx + sz * sx
        t(2, 1) = sz * cy : t(2, 2) = sz * sy * sx + cz * cx : t(2, 3) = sz * sy * cx - cz * sx
        t(3, 1) = -sy : t(3, 2) = cy * sx : t(3, 3) = cy * cx
        For i = 1 To 3
            t(i, 4) = 0
            t(4, i) = 0
        Next i
        t(4, 4) = 1
    End Sub

    ''' <summary>座標軸を回す向きの変換行列（TmatrixCalD の逆向き、TmatMulti の積の順と対）</summary>
    Public Sub TmatrixCalE(ByVal ax As Single, ByVal ay As Single, ByVal az As Single, ByVal t(,) As Single)
        ' All three angles are negated but the Rz·Ry·Rx order is kept.
        TmatrixCalD(-ax, -ay, -az, t)
    End Sub

    ''' <summary>b ← b・a（a を先に作用させる合成、結果は第2引数へ）</summary>
    Public Sub TmatMulti(ByVal a(,) As Single, ByVal b(,) As Single)
        Dim i, j, k As Integer
        ' The product is built in the local t and copied afterwards, so b is read unchanged during
        ' the whole sum. This also holds when a and b are the same array.
        Dim t(4, 4) As Single
        For i = 1 To 4
            For j = 1 To 4
                For k = 1 To 4
                    t(i, j) = t(i, j) + b(i, k) * a(k, j)
                Next k
            Next j
        Next i
        For i = 1 To 4
            For j = 1 To 4
                b(i, j) = t(i, j)
            Next j
        Next i
    End Sub

    ''' <summary>投影座標の範囲を dx×dy 画素の作画域へ縦横同じ倍率で中央に収める変換を決める</summary>
    Public Sub DrawScale(ByVal dpix As Single, ByVal dpiy As Single, ByVal dx As Single, ByVal dy As Single, ByVal xmin As Single, ByVal xmax As Single, ByVal ymin As Single, ByVal ymax As Single)
        Dim sx, sy As Single
        sx = 1.0E+30 : sy = 1.0E+30
        ' Example: dx = 400, dy = 300, x range 0–2 and y range 0–1 give sx = 200 and sy = 300. The
        ' smaller value, 200, is used for both axes, so OffXS = 0 and OffYS = 0.5·(300-200) = 50.
        If xmax > xmin Then sx = dx / (xmax - xmin)
        If ymax > ymin Then sy = dy / (ymax - ymin)
        ScaleS = Math.Min(sx, sy)
        ' When both ranges are zero (a single point, or no visible node), both scales stay 1E30
        ' and a scale of 1 is used instead.
        If ScaleS > 1.0E+29 Then ScaleS = 1
        XminS = xmin : YminS = ymin
        OffXS = 0.5 * (dx - ScaleS * (xmax - xmin))
        OffYS = 0.5 * (dy - ScaleS * (ymax - ymin))
    End Sub

    ''' <summary>投影座標を画素座標へ（y は上下反転）</summary>
    Public Sub XYCalc(ByRef x As Single, ByRef y As Single)
        ' With the DrawScale example above, the projected point (1, 0.5) maps to x = Xlower + 200
        ' and y = Yupper - 50 - 100. Larger projected y moves up the screen.
        x = Xlower + OffXS + (x - XminS) * ScaleS
        y = Yupper - OffYS - (y - YminS) * ScaleS
    End Sub

    ''' <summary>Xmouse、Ymouse（1～2）を画素座標から投影座標へ（XYCalc の逆変換、その場で置換え）</summary>
    Public Sub MouseCalc()
        Dim i As Integer
        For i = 1 To 2
            ' This solves the XYCalc formulas for the projected coordinates. It therefore needs
            ' the ScaleS, OffXS, OffYS, XminS and YminS left by the last DrawScale.
            Xmouse(i) = (Xmouse(i) - Xlower - OffXS) / ScaleS + XminS
            Ymouse(i) = (Yupper - OffYS - Ymouse(i)) / ScaleS + YminS
        Next i
    End Sub

    ''' <summary>表示要素の面のうち、他の表示要素と共有しない面を外面（KSelem=1）とする</summary>
    Public Sub InnerCheck2(ByVal k1 As Integer, ByVal k2 As Integer)
        Dim ne, f As Integer
        ' Counts how many visible elements list each face, keyed by FaceKey.
        Dim cnt As New Dictionary(Of String, Integer)
        Dim key As String
        For ne = k1 To k2
            If KdrawElem(ne) > 0 Then
                For f = 1 To 6
                    key = FaceKey(ne, f)
                    If cnt.ContainsKey(key) Then cnt(key) += 1 Else cnt.Add(key, 1)
                Next f
            End If
        Next ne
        For ne = k1 To k2
            For f = 1 To 6
                ' Faces of hidden elements are cleared. A visible face counted once is outer; a
                ' count of 2 or more makes it inner. Because hidden elements add no counts, faces
                ' next to cut-away or searched-out elements become outer.
                KSelem(ne, f) = 0
                If KdrawElem(ne) > 0 Then
                    ' The key is always present here, because the first pass added all six faces
                    ' of every visible element.
                    If cnt(FaceKey(ne, f)) = 1 Then KSelem(ne, f) = 1
                End If
            Next f
        Next ne
    End Sub

    '面の角節点番号を並べ替えた文字列（同じ面の判定用）
    Private Function FaceKey(ByVal ne As Integer, ByVal f As Integer) As String
        Dim kp(8) As Integer
        Dim c(3) As Integer
        SurfaceSet(ne, f, kp)
        ' Entries 1, 3, 5 and 7 of a FaceNodeTable row are the face's corner nodes. Sorting them
        ' gives equal keys when two elements list the same face from a different start or in the
        ' opposite direction.
        c(0) = kp(1) : c(1) = kp(3) : c(2) = kp(5) : c(3) = kp(7)
        Array.Sort(c)
        FaceKey = c(0) & "," & c(1) & "," & c(2) & "," & c(3)
    End Function

    ''' <summary>視点向きの印（2）を外面（1）に戻す。内外の判定は残す</summary>
    Public Sub OuterReset(ByVal k1 As Integer, ByVal k2 As Integer)
        Dim ne, f As Integer
        For ne = k1 To k2
            For f = 1 To 6
                ' Only 2 is reset, so the inner/outer result of InnerCheck2 survives. EyeCheck can
                ' then be rerun after a rotation without recounting faces.
                If KSelem(ne, f) = 2 Then KSelem(ne, f) = 1
            Next f
        Next ne
    End Sub

    ''' <summary>外面のうち視点を向く面に印（KSelem=2）を付ける：(面中心−視点)・外向き法線 &lt; 0</summary>
    Public Sub EyeCheck(ByVal k1 As Integer, ByVal k2 As Integer)
        Dim ne, f, k, ip, kn As Integer
        Dim kp(8) As Integer
        Dim gx, gy, gz, px, py, pz, nx, ny, nz, d As Single
        For ne = k1 To k2
            If KdrawElem(ne) > 0 Then
                '要素の重心
                gx = 0 : gy = 0 : gz = 0
                For k = 1 To 20
                    ip = NNelem(ne, k)
                    gx += Xmodel(ip) / 20 : gy += Ymodel(ip) / 20 : gz += Zmodel(ip) / 20
                Next k
                For f = 1 To 6
                    If KSelem(ne, f) > 0 Then
                        SurfaceSet(ne, f, kp)
                        '面中心と周上の順による法線（Newell法）
                        px = 0 : py = 0 : pz = 0 : nx = 0 : ny = 0 : nz = 0
                        For k = 1 To 8
                            ' kn is the next node round the face; for k = 8 it wraps to kp(1),
                            ' closing the loop for the Newell sums.
                            ip = kp(k) : kn = kp(k Mod 8 + 1)
                            px += Xmodel(ip) / 8 : py += Ymodel(ip) / 8 : pz += Zmodel(ip) / 8
                            nx += (Ymodel(ip) - Ymodel(kn)) * (Zmodel(ip) + Zmodel(kn))
                            ny += (Zmodel(ip) - Zmodel(kn)) * (Xmodel(ip) + Xmodel(kn))
                            nz += (Xmodel(ip) - Xmodel(kn)) * (Ymodel(ip) + Ymodel(kn))
                        Next k
                        '法線を要素の外向きにそろえる
                        If (px - gx) * nx + (py - gy) * ny + (pz - gz) * nz < 0 Then
                            nx = -nx : ny = -ny : nz = -nz
                        End If
                        ' The eye sits at (0, -Rlenmodel, Eyeh) in model coordinates, so d = (face
                        ' centre - eye)·n. A negative d means the outward normal points back
                        ' toward the eye.
                        d = px * nx + (py + Rlenmodel) * ny + (pz - Eyeh) * nz
                        ' Only faces already marked outer reach this line. Faces turned away from
                        ' the eye stay 1; inner faces stay 0.
                        KSelem(ne, f) = IIf(d < 0, 2, 1)
                    End If
                Next f
            End If
        Next ne
    End Sub

    ''' <summary>視点向きの面（KSelem=2）を視点から遠い順に KEorder、KSorder へ並べ、NSdraw に数を入れる</summary>
    Public Sub SurfSort(ByVal k1 As Integer, ByVal k2 As Integer)
        Dim ne, f, k, ip, n As Integer
        Dim kp(8) As Integer
        Dim px, py, pz As Single
        ' The arrays hold 6·Nelem+1 entries, enough for six faces of every element, and are filled
        ' from index 0.
        Dim dist(6 * Nelem) As Single
        Dim code(6 * Nelem) As Integer
        n = 0
        For ne = k1 To k2
            If KdrawElem(ne) > 0 Then
                For f = 1 To 6
                    If KSelem(ne, f) = 2 Then
                        SurfaceSet(ne, f, kp)
                        px = 0 : py = 0 : pz = 0
                        For k = 1 To 8
                            ip = kp(k)
                            px += Xmodel(ip) / 8 : py += Ymodel(ip) / 8 : pz += Zmodel(ip) / 8
                        Next k
                        '遠い順に並べるため距離の符号を変える
                        dist(n) = -(px ^ 2 + (py + Rlenmodel) ^ 2 + (pz - Eyeh) ^ 2)
                        ' Element and face are packed into one integer; a face number of 1 to 6
                        ' fits in the last digit. For example, element 37, face 4 gives 374.
                        code(n) = 10 * ne + f
                        n = n + 1
                    End If
                Next f
            End If
        Next ne
        ' Only entries 0..n-1 are sorted, and each code moves with its distance key.
        Array.Sort(dist, code, 0, n)
        NSdraw = n
        For k = 1 To n
            ' Unpacks the code: 374 gives KEorder = 37 and KSorder = 4. The output lists are
            ' filled from index 1.
            KEorder(k) = code(k - 1) \ 10
            KSorder(k) = code(k - 1) Mod 10
        Next k
    End Sub

    ''' <summary>Xdraw、Ydraw（1～n）の多角形を colorx で塗り、kind > 0 なら黒枠を描く</summary>
    Public Sub PaintExe(ByVal gr As Graphics, ByVal n As Integer, ByVal colorx As Color, ByVal kind As Integer)
        Dim k As Integer
        ' Xdraw and Ydraw are read from index 1 into the 0-based point array, and CInt rounds each
        ' coordinate to a whole pixel.
        Dim pts(n - 1) As Point
        For k = 1 To n
            pts(k - 1) = New Point(CInt(Xdraw(k)), CInt(Ydraw(k)))
        Next k
        Using br As New SolidBrush(colorx)
            gr.FillPolygon(br, pts)
        End Using
        ' The outline is drawn after the fill so the fill does not cover it.
        If kind > 0 Then gr.DrawPolygon(Pens.Black, pts)
    End Sub

    ''' <summary>
    ''' ドラッグ矩形の消去。矩形は画面座標の反転枠（フォームの DrawFocusRect2）で描かれ、
    ''' 呼び出し後に必ず ReDrawExe か InitDrawExe で描き直されるので、ここでは何もしない。
    ''' </summary>
    Public Sub DrawFocusRect(ByVal gr As Graphics)
    End Sub

    ''' <summary>
    ''' k1～k2 の表示要素のうち投影座標の重心が矩形 Xmouse、Ymouse（投影座標）の内にあるものだけ残し、
    ''' k1、k2 を残った要素の最小、最大番号にする（なければ k1=0）
    ''' </summary>
    Public Sub ElemSearch(ByRef k1 As Integer, ByRef k2 As Integer, ByVal xs() As Single, ByVal ys() As Single)
        Dim ne, k, ip, n1, n2 As Integer
        Dim gx, gy As Single
        n1 = 0 : n2 = 0
        For ne = k1 To k2
            If KdrawElem(ne) > 0 Then
                gx = 0 : gy = 0
                For k = 1 To 20
                    ip = NNelem(ne, k)
                    gx += xs(ip) / 20 : gy += ys(ip) / 20
                Next k
                ' Using Min and Max accepts a rectangle dragged in any direction. A centroid
                ' exactly on the edge counts as inside.
                If gx >= Math.Min(Xmouse(1), Xmouse(2)) And gx <= Math.Max(Xmouse(1), Xmouse(2)) And
                   gy >= Math.Min(Ymouse(1), Ymouse(2)) And gy <= Math.Max(Ymouse(1), Ymouse(2)) Then
                    If n1 = 0 Then n1 = ne
                    n2 = ne
                Else
                    KdrawElem(ne) = 0
                End If
            End If
        Next ne
        ' The range is narrowed to the first and last kept element numbers. With no element
        ' inside, both become 0 and every element tested was hidden.
        k1 = n1
        k2 = n2
    End Sub

    ''' <summary>
    ''' 画像中心の回りにドラッグ（Xmouse、Ymouse の1→2、画素）が回った角度（度、画面上で反時計回りが正）。
    ''' kq は中点の象限（1 右上 2 左上 3 左下 4 右下）。角度が0なら kq=0 で取り消す
    ''' </summary>
    Public Sub RotateCalc(ByRef kq As Integer, ByRef ang As Single)
        Dim xc, yc, a1, a2 As Double
        xc = 0.5 * (Xlower + Xupper)
        yc = 0.5 * (Ylower + Yupper)
        ' The y differences are taken as yc - Ymouse because pixel y grows downward, so Atan2
        ' gives angles that increase counter-clockwise on screen. For example, a drag from right
        ' of the centre to straight above it gives 0 then 90 degrees.
        a1 = Math.Atan2(yc - Ymouse(1), Xmouse(1) - xc)
        a2 = Math.Atan2(yc - Ymouse(2), Xmouse(2) - xc)
        ang = (a2 - a1) * 180 / Math.PI
        ' Wrapping into -180..180 avoids a jump of about 360 when the drag crosses the left
        ' horizontal. From 170 to -170 degrees the difference is -340, which becomes +20.
        If ang > 180 Then ang -= 360
        If ang < -180 Then ang += 360
        ' For any non-zero angle, kq is left as the caller passed it.
        If ang = 0 Then kq = 0
    End Sub

    ''' <summary>
    ''' 最大変位 delta がモデルの対角長（KE1～KE2）の約1割に見える変位倍率を 1,2,5×10^n に丸めて ratio へ。
    ''' delta = 0 なら 1
    ''' </summary>
    Public Sub DispRateAnim(ByRef ratio As Single, ByVal delta As Single)
        Dim rl, r, e As Single
        Dim amax(3), amin(3) As Single
        ratio = 1
        If delta <= 0 Then Exit Sub
        ' rl is the diagonal of the node bounding box of elements KE1..KE2 in the undeformed
        ' coordinates, regardless of which elements are drawn.
        AxisCheck(KE1, KE2, rl, amax, amin, Xdata, Ydata, Zdata)
        r = 0.1 * rl / delta
        If r <= 0 Then Exit Sub
        ' r is rounded down to 1, 2 or 5 times a power of ten. Example: rl = 10 and delta = 0.003
        ' give r = 333.3 and e = 100; r/e = 3.33, so ratio = 200.
        e = 10 ^ Math.Floor(Math.Log10(r))
        If r / e >= 5 Then
            ratio = 5 * e
        ElseIf r / e >= 2 Then
            ratio = 2 * e
        Else
            ratio = e
        End If
    End Sub

End Module
