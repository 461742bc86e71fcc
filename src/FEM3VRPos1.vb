''' <summary>
''' 等高線図（KindPost 1）と変位図（KindPost 2）：指定した出力ステップを結果ファイルから読み、
''' 隠面処理した透視図に、変数の値の色分け（凡例付き）または変形後のメッシュ（変形前の輪郭の上）を描く。
''' </summary>
Public Class FEM3VRPos1
    ''' <summary>
    ''' Off-screen image shown in PictureBox1; DrawExe draws into it and then refreshes the box.
    ''' </summary>
    Private PicImage As Bitmap
    Dim Kstepl() As Integer          'ステップ選択の項目ごとのステップ番号
    Dim Xs0(), Ys0() As Single       '変形前の透視座標（変位図の輪郭）
    Const Nband As Integer = 10      '等高線の色分け数
    Const Ndiv As Integer = 6        '面の分割数（n×n の小四角形）

    Private Sub FEM3VRPos1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i, kl, ki As Integer
        Dim dmax As Single
        If KindPost = 1 Then
            Label1.Text = "等高線図の作成"
            Label4.Visible = False
            TextBox1.Visible = False
        Else
            Label1.Text = "変位図の作成"
            Label3.Visible = False
            ComboBox2.Visible = False
        End If
        Me.Text = Label1.Text
        ' A DistFactor of 0 counts as unset, and only then do the distance and height factors get
        ' defaults. DrawExecute multiplies both by Rlenmax. ZRotate goes back to 30 on every load.
        If DistFactor = 0 Then
            DistFactor = 3
            HFactor = 2
        End If
        ZRotate = 30

        ' 書かれたステップ：一般応答は 0、Nstep の倍数と最終ステップ L（L·DTime + 0.01·DTime が
        ' TimeMax を超える最初のステップ）、周波数応答は 0～NdivCyc
        If KAnal = 0 Then
            ' Example: TimeMax 1, DTime 0.1, Nstep 3 gives kl = Int(9.99) + 1 = 10. The listed
            ' steps are 0, 3, 6, 9 and 10, so ki = 5, which fills Kstepl(0..4) sized by 10 \ 3 +
            ' 1. Nstep must not be 0, or Mod fails.
            kl = Int(TimeMax / DTime - 0.01) + 1
            ReDim Kstepl(kl \ Nstep + 1)
            ki = 0
            For i = 0 To kl
                ' The last step kl is added once even when it is itself a multiple of Nstep.
                If i Mod Nstep = 0 Or i = kl Then
                    Kstepl(ki) = i
                    ComboBox1.Items.Add("時間No." & Str(i))
                    ki = ki + 1
                End If
            Next i
        Else
            ReDim Kstepl(NdivCyc)
            For i = 0 To NdivCyc
                Kstepl(i) = i
                ComboBox1.Items.Add("角度No." & Str(i))
            Next i
        End If
        ' The final step is selected by default. Variable index 12 becomes kv 13, the last stress
        ' column in NodeValue.
        ComboBox1.SelectedIndex = ComboBox1.Items.Count - 1
        ComboBox2.SelectedIndex = 12

        DrawAreaSet()
        PicImage = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        PictureBox1.Image = PicImage
        ReDim Xs0(Npoint), Ys0(Npoint)

        ' ki now receives StepRead's result and no longer holds the item count. If nothing is
        ' read, the picture stays blank.
        StepRead(ki)
        If ki = 0 Then Exit Sub
        '変位作画の倍率の初期値
        For i = 1 To Npoint
            For kl = 1 To 3
                If Math.Abs(Tdisp(i, kl)) > dmax Then dmax = Math.Abs(Tdisp(i, kl))
            Next kl
        Next i
        DispRateAnim(DispRatio, dmax)
        TextBox1.Text = Str(DispRatio)
        DrawExe()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click     '作画
        Dim ki As Integer
        StepRead(ki)
        If ki > 0 Then DrawExe()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click     '終了
        Me.Close()
    End Sub

    Private Sub StepRead(ByRef ki As Integer)
        ' Kstepl is indexed by the selected item, so the combo items must stay in the same order
        ' as Kstepl.
        Kstep = Kstepl(ComboBox1.SelectedIndex)
        ki = 0
        ' CfileInputU leaves ki at 0 when Fy has no data for Kstep.
        CfileInputU(Fy, ki, Kstep)
        If ki = 0 Then
            MsgBox("指定ステップのデータがありません！", MsgBoxStyle.OkOnly, "ファイルエラー")
        End If
    End Sub

    Private Sub DrawAreaSet()
        ' 上は題名と時間の2行、等高線図は右に凡例の幅を空ける
        Xlower = 40
        ' The top margin of 50 holds the two header lines. Contour plots keep 140 px on the right
        ' for the legend drawn at Width − 120.
        Xupper = PictureBox1.Width - 40
        If KindPost = 1 Then Xupper = PictureBox1.Width - 140
        Ylower = 50
        Yupper = PictureBox1.Height - 30
    End Sub

    Private Sub DrawExe()
        Dim gr As Graphics
        gr = Graphics.FromImage(PictureBox1.Image)
        gr.Clear(Color.White)
        DrawExecute(gr)
        gr.Dispose()
        PictureBox1.Refresh()
    End Sub

    ''' <summary>x,y,z から中心を引き TransMat で回して、透視座標 Xscreen, Yscreen を求める</summary>
    Private Sub ScreenSet(ByVal x() As Single, ByVal y() As Single, ByVal z() As Single)
        Dim np As Integer
        For np = 1 To Npoint
            ' Subtracting CenterPos makes the TransMat rotation turn about the model centre. The
            ' results go into Xscreen/Yscreen, so a second call overwrites the first.
            Xmodel(np) = x(np) - CenterPos(1)
            Ymodel(np) = y(np) - CenterPos(2)
            Zmodel(np) = z(np) - CenterPos(3)
        Next np
        ModelTrans(Npoint, Xmodel, Ymodel, Zmodel)
        CoordiChange(Rlenmodel)
        PerspecCalc(KE1, KE2, 0.8 * Rlenmax, Xview, Yview, Zview, Xscreen, Yscreen)
    End Sub

    Private Sub DrawExecute(ByVal gr As Graphics)
        Dim i, k, np, kv, npmax, npmin As Integer
        Dim xa, xb, ya, yb, vmin, vmax, dmax As Single
        Dim FX As String
        Dim xf As New Font("ＭＳ ゴシック", 9)

        AxisCheck(KE1, KE2, Rlenmax, AxisMax, AxisMin, Xdata, Ydata, Zdata)
        For i = 1 To 3
            ' The centre is the midpoint of each axis's bounds, for example −2 and 6 give 2.
            CenterPos(i) = 0.5 * (AxisMin(i) + AxisMax(i))
        Next i
        Eyeh = Rlenmax * HFactor
        Rlenmodel = Rlenmax * DistFactor
        TmatrixCalD(0, 0, ZRotate, TransMat)
        ' This screen pass uses undeformed coordinates, and its extents start the drawing range.
        ScreenSet(Xdata, Ydata, Zdata)
        AxisCheckS(KE1, KE2, XaxisMin, XaxisMax, YaxisMin, YaxisMax, Xscreen, Yscreen)
        If KindPost <> 1 Then
            '変形後の座標（変形前の輪郭と両方が入る範囲にする）
            DispRatio = Val(TextBox1.Text)
            ' The undeformed screen points are copied to Xs0/Ys0 before ScreenSet overwrites
            ' Xscreen with the deformed shape. npmax stays 0 when every displacement is 0.
            For np = 1 To Npoint
                Xs0(np) = Xscreen(np)
                Ys0(np) = Yscreen(np)
                Xnew(np) = Xdata(np) + DispRatio * Tdisp(np, 1)
                Ynew(np) = Ydata(np) + DispRatio * Tdisp(np, 2)
                Znew(np) = Zdata(np) + DispRatio * Tdisp(np, 3)
                For k = 1 To 3
                    If Math.Abs(Tdisp(np, k)) > dmax Then
                        dmax = Math.Abs(Tdisp(np, k))
                        npmax = np
                    End If
                Next k
            Next np
            ScreenSet(Xnew, Ynew, Znew)
            AxisCheckS(KE1, KE2, xa, xb, ya, yb, Xscreen, Yscreen)
            ' The extents are widened to cover both shapes, so DrawScale fits both the outline and
            ' the deformed mesh.
            If xa < XaxisMin Then XaxisMin = xa
            If xb > XaxisMax Then XaxisMax = xb
            If ya < YaxisMin Then YaxisMin = ya
            If yb > YaxisMax Then YaxisMax = yb
        End If
        DrawScale(gr.DpiX, gr.DpiY, Xupper - Xlower, Yupper - Ylower, XaxisMin, XaxisMax, YaxisMin, YaxisMax)
        '隠面処理：外側の面のうち視点を向く面を奥から順に
        ReDim KSelem(Nelem, 6)
        InnerCheck2(KE1, KE2)
        EyeCheck(KE1, KE2)
        SurfSort(KE1, KE2)

        If KindPost = 1 Then
            ' Extremes are seeded from node 1 and scanned from node 2. A tie keeps the earlier
            ' node.
            kv = ComboBox2.SelectedIndex + 1
            vmax = NodeValue(1, kv)
            vmin = vmax
            npmax = 1
            npmin = 1
            For np = 2 To Npoint
                xa = NodeValue(np, kv)
                If xa > vmax Then vmax = xa : npmax = np
                If xa < vmin Then vmin = xa : npmin = np
            Next np
            ' Faces are filled and outlined in the sorted order, so a later face paints over any
            ' earlier one it overlaps.
            For i = 1 To NSdraw
                SurfaceSet(KEorder(i), KSorder(i), KsurfPoint)
                FaceContour(gr, kv, vmin, vmax)
                FaceLine(gr, Xscreen, Yscreen, Pens.Black)
            Next i
            LegendDraw(gr, xf, vmin, vmax)
            Label5.Text = ComboBox2.Text & "  最大値" & Str(vmax) & "（節点" & Str(npmax) & "）  最小値" & Str(vmin) & "（節点" & Str(npmin) & "）"
        Else
            ' The first pass draws every undeformed outline in grey. The second fills each
            ' deformed face with white over the eight perimeter points in Xdraw/Ydraw, hiding the
            ' grey lines behind it.
            For i = 1 To NSdraw
                SurfaceSet(KEorder(i), KSorder(i), KsurfPoint)
                FaceLine(gr, Xs0, Ys0, Pens.DarkGray)
            Next i
            For i = 1 To NSdraw
                SurfaceSet(KEorder(i), KSorder(i), KsurfPoint)
                For k = 1 To 8
                    xa = Xscreen(KsurfPoint(k))
                    ya = Yscreen(KsurfPoint(k))
                    XYCalc(xa, ya)
                    Xdraw(k) = xa
                    Ydraw(k) = ya
                Next k
                PaintExe(gr, 8, Color.White, 1)
            Next i
            Label5.Text = "最大変位量" & Str(dmax) & "（節点" & Str(npmax) & "）"
        End If

        FX = Title
        ' Both header lines, at y = 8 and y = 26, sit inside the 50-pixel top margin.
        gr.DrawString(FX, xf, Brushes.Black, 10, 8)
        If KAnal = 0 Then
            FX = "時間No." & Str(Kstep) & "    時間" & Str(TimeNew)
        Else
            FX = "角度No." & Str(Kstep) & "    角度" & Str(AngleN)
        End If
        If KindPost = 1 Then
            FX = FX & "    変数 " & ComboBox2.Text
        Else
            FX = FX & "    変位作画の倍率" & Str(DispRatio)
        End If
        gr.DrawString(FX, xf, Brushes.Black, 10, 26)
        xf.Dispose()
    End Sub

    ''' <summary>変数 kv（1～3：δX～δZ、4～13：σx～σmises）の節点 np の値</summary>
    Private Function NodeValue(ByVal np As Integer, ByVal kv As Integer) As Single
        ' Example: kv 2 returns Tdisp(np, 2), and kv 13 returns Tstress(np, 10).
        If kv <= 3 Then
            NodeValue = Tdisp(np, kv)
        Else
            NodeValue = Tstress(np, kv - 3)
        End If
    End Function

    ''' <summary>面 KsurfPoint の周の8点を結ぶ</summary>
    Private Sub FaceLine(ByVal gr As Graphics, ByVal xs() As Single, ByVal ys() As Single, ByVal pn As Pen)
        Dim k As Integer
        Dim xa, ya As Single
        Dim pts(7) As PointF
        For k = 1 To 8
            xa = xs(KsurfPoint(k))
            ya = ys(KsurfPoint(k))
            XYCalc(xa, ya)
            pts(k - 1) = New PointF(xa, ya)
        Next k
        gr.DrawPolygon(pn, pts)
    End Sub

    ''' <summary>
    ''' 面 KsurfPoint を8節点のセレンディピティ形状関数で Ndiv×Ndiv の小四角形に分け、
    ''' 中心の補間値の色帯で塗る
    ''' </summary>
    Private Sub FaceContour(ByVal gr As Graphics, ByVal kv As Integer, ByVal vmin As Single, ByVal vmax As Single)
        ' The (ξ, η) square [−1, 1]² is split into steps of 2/Ndiv = 1/3. Cell (0, 0) has corners
        ' (−1, −1), (−2/3, −1), (−2/3, −2/3) and (−1, −2/3), so curved mid-side faces are followed
        ' piece by piece. Each face gets 36 quads.
        Dim i, j, k, m As Integer
        Dim xa, ya, v As Single
        Dim fx(8), fy(8), fv(8), sf(8) As Single
        Dim xi(4), eta(4) As Single
        For k = 1 To 8
            fx(k) = Xscreen(KsurfPoint(k))
            fy(k) = Yscreen(KsurfPoint(k))
            fv(k) = NodeValue(KsurfPoint(k), kv)
        Next k
        For i = 0 To Ndiv - 1
            For j = 0 To Ndiv - 1
                xi(1) = -1 + 2 * i / Ndiv : eta(1) = -1 + 2 * j / Ndiv
                xi(2) = xi(1) + 2 / Ndiv : eta(2) = eta(1)
                xi(3) = xi(2) : eta(3) = eta(1) + 2 / Ndiv
                xi(4) = xi(1) : eta(4) = eta(3)
                For m = 1 To 4
                    ShapeFace(xi(m), eta(m), sf)
                    xa = 0 : ya = 0
                    For k = 1 To 8
                        xa = xa + sf(k) * fx(k)
                        ya = ya + sf(k) * fy(k)
                    Next k
                    XYCalc(xa, ya)
                    Xdraw(m) = xa
                    Ydraw(m) = ya
                Next m
                ' The cell centre is the first corner plus half a step, 1/Ndiv. For cell (0, 0)
                ' that is (−5/6, −5/6). Its interpolated value picks the single colour of the
                ' whole quad.
                ShapeFace(xi(1) + 1 / Ndiv, eta(1) + 1 / Ndiv, sf)
                v = 0
                For k = 1 To 8
                    v = v + sf(k) * fv(k)
                Next k
                PaintExe(gr, 4, BandColor(BandNo(v, vmin, vmax, Nband), Nband), 0)
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' 面の8節点（角、中間、角…の周順）の形状関数：角 1,3,5,7 は (ξ,η) = (-1,-1),(1,-1),(1,1),(-1,1)
    ''' </summary>
    Private Sub ShapeFace(ByVal xi As Single, ByVal eta As Single, ByVal sf() As Single)
        ' Each function is 1 at its own node and 0 at the other seven, and together they sum to 1.
        ' At (−1, −1), sf(1) = 0.25·2·2·1 = 1 and sf(2) = 0.
        sf(1) = 0.25 * (1 - xi) * (1 - eta) * (-xi - eta - 1)
        sf(3) = 0.25 * (1 + xi) * (1 - eta) * (xi - eta - 1)
        sf(5) = 0.25 * (1 + xi) * (1 + eta) * (xi + eta - 1)
        sf(7) = 0.25 * (1 - xi) * (1 + eta) * (-xi + eta - 1)
        sf(2) = 0.5 * (1 - xi * xi) * (1 - eta)
        sf(4) = 0.5 * (1 + xi) * (1 - eta * eta)
        sf(6) = 0.5 * (1 - xi * xi) * (1 + eta)
        sf(8) = 0.5 * (1 - xi) * (1 - eta * eta)
    End Sub

    ''' <summary>値 v の色帯番号（1～nb）：最小値は1、最大値は nb、幅0なら1</summary>
    Private Function BandNo(ByVal v As Single, ByVal vmin As Single, ByVal vmax As Single, ByVal nb As Integer) As Integer
        Dim k As Integer
        ' The range is (v − vmin)/(vmax − vmin)·nb, plus 1, then clamped. Examples: v at a quarter
        ' of the range gives Int(2.5) + 1 = 3, and v = vmax gives 11, clamped to 10.
        If vmax <= vmin Then Return 1
        k = Int((v - vmin) / (vmax - vmin) * nb) + 1
        If k < 1 Then k = 1
        If k > nb Then k = nb
        Return k
    End Function

    ''' <summary>色帯 k の色：1 青 → 水色 → 緑 → 黄 → nb 赤（色相 240°～0°）</summary>
    Private Function BandColor(ByVal k As Integer, ByVal nb As Integer) As Color
        Dim h As Single
        Dim c As Integer
        ' h runs from 240 for k = 1, giving blue through Case Else, down to 0 for k = nb, giving
        ' red. Example: k = 5, nb = 10 gives h = 133.3 and c = CInt(56.7) = 57, so Case 2 gives
        ' (0, 255, 57).
        h = 240 * (nb - k) / (nb - 1)
        c = CInt(255 * (h Mod 60) / 60)
        Select Case Int(h / 60)
            Case 0
                Return Color.FromArgb(255, c, 0)
            Case 1
                Return Color.FromArgb(255 - c, 255, 0)
            Case 2
                Return Color.FromArgb(0, 255, c)
            Case 3
                Return Color.FromArgb(0, 255 - c, 255)
            Case Else
                Return Color.FromArgb(0, 0, 255)
        End Select
    End Function

    ''' <summary>凡例：右端に色帯を上が最大で並べ、境界の値を添える</summary>
    Private Sub LegendDraw(ByVal gr As Graphics, ByVal xf As Font, ByVal vmin As Single, ByVal vmax As Single)
        Dim k, xb, yb As Integer
        Dim v As Single
        xb = PictureBox1.Width - 120
        For k = 1 To Nband
            ' Band Nband is at the top, at y = 60, and band 1 is at the bottom, at y = 330.
            yb = 60 + (Nband - k) * 30
            gr.FillRectangle(New SolidBrush(BandColor(k, Nband)), xb, yb, 20, 30)
            gr.DrawRectangle(Pens.Black, xb, yb, 20, 30)
        Next k
        For k = 0 To Nband
            ' Boundary k is the upper edge of band k. Its label goes 6 px above the top of that
            ' band, and boundary 0 sits under band 1.
            v = vmin + (vmax - vmin) * k / Nband
            gr.DrawString(Format(v, "0.000E+00"), xf, Brushes.Black, xb + 24, 54 + (Nband - k) * 30)
        Next k
    End Sub

End Class
