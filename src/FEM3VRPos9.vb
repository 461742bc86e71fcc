' Shows a 3D finite-element model held in shared arrays and animates its deformed shape, frame by
' frame, from the result file named in Fy. KAnal picks whether frames are time steps or angle
' steps within a cycle. DrawExecute builds the still view: it centres the model, sets up the view
' transform and projects it through CoordiChange and PerspecCalc. It then passes DrawScale bounds
' that CfileCheckU has widened to cover every animation frame, and draws the faces. Shift-drags
' add rotations to TransMat and fold them into TransMatA, while plain drags pick a rectangle to
' zoom into. Button1 and Button7 replay frames from one open reader through CfileInput1U and
' DrawExecute2, either to the screen or to numbered JPEG files, and the flags the handlers set
' decide which drawing steps rerun.
Option Strict Off
Option Explicit On

Public Class FEM3VRPos9
    ''' <summary>
    ''' Offscreen bitmap shown by PictureBox1; it is replaced whenever the picture box size may have
    ''' changed or a new animation frame starts.
    ''' </summary>
    Private PicImage As Bitmap
    Dim Fx As String
    ''' <summary>
    ''' 0 makes DrawExecute recompute the model extents and, unless a zoom is in progress, re-centre
    ''' the model and reset the view. InitDrawExe sets it to 2 after drawing, and any value above 0
    ''' lets TextInputAll detect edited parameters.
    ''' </summary>
    Dim InitFlag As Integer
    ''' <summary>
    ''' 1 while Shift is held, which turns left-button drags into view rotations instead of zoom
    ''' rectangles; KeyUp clears it on release of any key.
    ''' </summary>
    Dim KeyShift As Integer
    ''' <summary>
    ''' 0 makes DrawExecute rebuild KSelem and rerun InnerCheck2; any other value calls OuterReset
    ''' instead. DrawExecute puts it back to 0 after each draw.
    ''' </summary>
    Dim KindRot As Integer
    ''' <summary>
    ''' Last time-step index for time-history results, Int(TimeMax / DTime + 0.001). The 0.001
    ''' absorbs rounding, so TimeMax 1 and DTime 0.1 give 10 even if the quotient comes out as
    ''' 9.9999.
    ''' </summary>
    Dim Kmax As Integer
    ''' <summary>
    ''' 0 means no drag, 1 means a button is down, and 2 means a focus rectangle is on screen and
    ''' must be drawn again to erase it. DrawExecute also skips re-centring while this is non-zero,
    ''' which keeps the current orientation during a zoom.
    ''' </summary>
    Dim KmouseDrag As Integer
    ''' <summary>
    ''' 0 means reuse the last projection. 1 recomputes everything including the eye height Eyeh. 2,
    ''' set after a rotation, recomputes the projection but keeps Eyeh.
    ''' </summary>
    Dim KparamChange As Integer
    ''' <summary>
    ''' Pen width for the animated outlines; TextInputAll clamps it to 1..3.
    ''' </summary>
    Dim LineWidth As Integer
    ''' <summary>
    ''' Seconds to hold each animation frame; 0 or less plays without waiting.
    ''' </summary>
    Dim TimeWait As Single
    ''' <summary>
    ''' Projection distance passed to PerspecCalc, set to 0.8 × Rlenmax whenever the projection is
    ''' rebuilt.
    ''' </summary>
    Dim RlenScreen As Single
    ''' <summary>
    ''' Last accepted mouse position inside the picture box, used to ignore MouseMove events that
    ''' did not move.
    ''' </summary>
    Dim Xmb, Ymb As Single
    Dim XYfocus As Rectangle
    ''' <summary>
    ''' Product of every view transform applied since the last reset, with 1-based indices.
    ''' Animation frames start from raw node data plus displacement, so they need this product to
    ''' match the orientation of the still view.
    ''' </summary>
    Dim TransMatA(4, 4) As Single

    ''' <summary>
    ''' Runs the same frame selection as the animation (every Nstep-th time step plus the last one,
    ''' or every angle step) and returns the smallest box in screen units that holds every displaced
    ''' frame, so the scale drawn by DrawExecute fits the whole animation. It opens its own reader
    ''' on fxx and closes it at the end.
    ''' </summary>
    Private Sub CfileCheckU(ByVal fxx As String, ByRef xamin As Single, _
                      ByRef xamax As Single, ByRef yamin As Single, ByRef yamax As Single)
        Dim sr As System.IO.StreamReader
        Dim sx() As String
        Dim ix, knum, kcal, kt, np, kp, kz, ksh As Integer
        Dim xa, xb, ya, yb As Single
        sr = New System.IO.StreamReader(fxx)

        Select Case KindElem
            Case 0
                ksh = 20
            Case Else
                ksh = 20
        End Select
        If KAnal = 0 Then
            knum = Kmax
        Else
            knum = NdivCyc
        End If
        kz = 0
        kt = 0
        ' For time history with Kmax 10 and Nstep 4, kt is 0 at steps 0, 4 and 8, and the "kcal =
        ' knum" test adds step 10. For angle results kt stays 0, so every step from 0 to NdivCyc
        ' is read.
        For kcal = 0 To knum
            If KAnal = 0 Then kt = kcal Mod Nstep
            If kt = 0 Or kcal = knum Then
                '計算データ
                If KAnal = 0 Then
                    ' Each search continues from the current position to the header of step kcal,
                    ' so the file must hold frames in ascending order.
                    Do
                        sx = sr.ReadLine.Split(",")
                    Loop Until sx(0) = "＜時間メッシュ番号、時間＞" AndAlso CInt(sx(1)) = kcal
                    ix = CInt(sx(1))
                    TimeNew = sx(2)
                Else
                    Do
                        sx = sr.ReadLine.Split(",")
                    Loop Until sx(0) = "＜周期内メッシュ番号、角度、周期内時間＞"
                    ix = CInt(sx(1))
                    AngleN = sx(2)
                    TimeNew = sx(3)
                End If

                ' Skips every line up to and including the displacement block marker; the next
                ' line is a label row.
                Do
                Loop Until sr.ReadLine = "＜変位データ＞"
                sr.ReadLine()     '(1,*)表記skip

                ' Each row holds a node's data with the x, y and z displacements in comma fields 2
                ' to 4.
                For np = 1 To Npoint
                    sx = sr.ReadLine.Split(",")
                    'x軸方向変位
                    For kp = 1 To 3
                        Tdisp(np, kp) = CSng(sx(kp + 1))
                    Next kp
                Next np

                '変位量を加算
                For np = 1 To Npoint
                    ' Deformed node position relative to the model centre, with displacement
                    ' magnified by DispRatio, exactly as DrawExecute2 forms it for the frame it
                    ' draws.
                    Xmodel2(np) = Xdata(np) - CenterPos(1) + DispRatio * Tdisp(np, 1)
                    Ymodel2(np) = Ydata(np) - CenterPos(2) + DispRatio * Tdisp(np, 2)
                    Zmodel2(np) = Zdata(np) - CenterPos(3) + DispRatio * Tdisp(np, 3)
                Next np
                '座標変換（アニメーションと同じ累積の変換）
                ModelTrans(Npoint, Xmodel2, Ymodel2, Zmodel2, TransMatA)
                ' Reorders the transformed points into the view arrays with model Z as view Y and
                ' model Y plus Rlenmodel as view Z, the same layout CoordiChange is given in
                ' DrawExecute.
                CoordiChange2(Rlenmodel)
                '透視計算
                PerspecCalc(KE1, KE2, RlenScreen, Xview2, Yview2, Zview2, _
                          Xscreen2, Yscreen2)
                'スクリーン上の座標最大値
                AxisCheckS(KE1, KE2, xa, xb, ya, yb, Xscreen2, Yscreen2)
                ' kz marks that the first selected frame (step 0, always selected) sets the box;
                ' later frames only widen it.
                If kz = 0 Then
                    xamin = xa
                    xamax = xb
                    yamin = ya
                    yamax = yb
                    kz = 1
                Else
                    If xa < xamin Then xamin = xa
                    If xb > xamax Then xamax = xb
                    If ya < yamin Then yamin = ya
                    If yb > yamax Then yamax = yb
                End If
            End If
        Next kcal
        sr.Close()
    End Sub

    ''' <summary>
    ''' Reads the frame numbered Kstep from the reader the caller keeps open, stores its node
    ''' displacements in Tdisp, and returns in delta the largest displacement length among the nodes
    ''' of drawn elements. Because the reader is shared, Kstep must rise from call to call, or the
    ''' header search runs past the end of the file.
    ''' </summary>
    Private Sub CfileInput1U(ByVal fxx As String, ByRef delta As Single, ByVal sr As System.IO.StreamReader)  '単独ケース
        Dim sx() As String
        Dim ix, k, np, ne, ns, kp As Integer
        Dim deltax As Single

        ' ns is the number of nodes read per element; for other KindElem values it stays 0 and
        ' delta comes out 0.
        Select Case KindElem
            Case 0
                ns = 20
        End Select
        '基準時刻でのデータ
        If KAnal = 0 Then
            ' Every header passed updates TimeNew (and AngleN), and the search stops only at the
            ' header whose number equals Kstep, so the values left are those of the requested
            ' step.
            Do
                sx = sr.ReadLine.Split(",")
                If sx(0) = "＜時間メッシュ番号、時間＞" Then
                    ix = CInt(sx(1))
                    TimeNew = sx(2)
                    If ix = Kstep Then Exit Do
                End If
            Loop
        Else
            Do
                sx = sr.ReadLine.Split(",")
                If sx(0) = "＜周期内メッシュ番号、角度、周期内時間＞" Then
                    ix = CInt(sx(1))
                    AngleN = sx(2)
                    TimeNew = sx(3)
                    If ix = Kstep Then Exit Do
                End If
            Loop
        End If

        Do
        Loop Until sr.ReadLine = "＜変位データ＞"
        sr.ReadLine()     '(1,*)表記skip

        'x軸方向変位
        For np = 1 To Npoint
            sx = sr.ReadLine.Split(",")
            Tdisp(np, 1) = CSng(sx(2))
            Tdisp(np, 2) = CSng(sx(3))
            Tdisp(np, 3) = CSng(sx(4))
        Next np

        delta = 0
        'ここで表示する要素で最大変位量を求める
        For ne = KE1 To KE2
            If KdrawElem(ne) > 0 Then
                ' NNelem maps an element and its local node number to a global node number, so
                ' nodes shared by elements are simply checked more than once.
                For k = 1 To ns
                    np = NNelem(ne, k)
                    deltax = 0
                    For kp = 1 To 3
                        ' Squared length is compared and the square root taken once at the end; a
                        ' displacement of (3, 4, 0) gives 25 here and delta 5.
                        deltax = deltax + Tdisp(np, kp) ^ 2
                    Next kp
                    If deltax > delta Then delta = deltax
                Next k
            End If
        Next ne
        delta = Math.Sqrt(delta)


    End Sub

    ''' <summary>
    ''' Pre-pass run once at load over every frame the animation will show. It returns in delta the
    ''' largest absolute displacement component of any drawn element's node, which Load passes to
    ''' DispRateAnim to choose DispRatio. Any read or parse failure propagates, and Finally still
    ''' closes the reader.
    ''' </summary>
    Private Sub CfileInput2U(ByVal fxx As String, ByRef delta As Single)  '全ケースの事前変位量のチェック
        Dim sr As System.IO.StreamReader
        Dim sx() As String
        Dim ix, k, knum, kcal, kt, np, kp, ne, ns As Integer
        Dim tx As Single

        Select Case KindElem
            Case 0
                ns = 20
        End Select

        sr = New System.IO.StreamReader(fxx)
        Try

            delta = 0

            If KAnal = 0 Then
                knum = Kmax
            Else
                knum = NdivCyc
            End If
            kt = 0
            For kcal = 0 To knum
                If KAnal = 0 Then kt = kcal Mod Nstep
                If kt = 0 Or kcal = knum Then
                    '計算データ
                    If KAnal = 0 Then
                        ' The header of step kcal, as Button1_Click plays it.
                        Do
                            sx = sr.ReadLine.Split(",")
                        Loop Until sx(0) = "＜時間メッシュ番号、時間＞" AndAlso CInt(sx(1)) = kcal
                        ix = CInt(sx(1))
                        TimeNew = sx(2)
                    Else
                        Do
                            sx = sr.ReadLine.Split(",")
                        Loop Until sx(0) = "＜周期内メッシュ番号、角度、周期内時間＞"
                        ix = CInt(sx(1))
                        AngleN = sx(2)
                        TimeNew = sx(3)
                    End If

                    Do
                    Loop Until sr.ReadLine = "＜変位データ＞" Or sr.EndOfStream
                    sr.ReadLine()     '(1,*)表記skip

                    For np = 1 To Npoint
                        sx = sr.ReadLine.Split(",")
                        'x軸方向変位
                        For kp = 1 To 3
                            Tdisp(np, kp) = CSng(sx(kp + 1))
                        Next kp
                    Next np

                    ' Skips the acceleration block (marker, label row and one row per node), so
                    ' the next header search starts after this frame's data.
                    sr.ReadLine()    '＜加速度データ＞
                    sr.ReadLine()      '(1,*)表記skip
                    For np = 1 To Npoint
                        sr.ReadLine()
                    Next np

                    'ここで表示する要素で最大変位量を求める
                    For ne = KE1 To KE2
                        If KdrawElem(ne) > 0 Then
                            For k = 1 To ns
                                np = NNelem(ne, k)
                                For kp = 1 To 3
                                    ' Components are compared one at a time, so a displacement of
                                    ' (3, 4, 0) counts as 4 here, whereas CfileInput1U would
                                    ' report 5 for it.
                                    tx = Math.Abs(Tdisp(np, kp))
                                    If tx > delta Then delta = tx
                                Next kp
                            Next k
                        End If
                    Next ne
                End If
            Next kcal
        Finally
            sr.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Copies the transformed model points into the view arrays: model X stays X, model Z becomes
    ''' view Y, and model Y shifted by rlenb becomes view Z.
    ''' </summary>
    Private Sub CoordiChange2(ByVal rlenb As Single)
        Dim ip As Integer

        '座標変換（スクリーン座標系）
        For ip = 1 To Npoint
            Xview2(ip) = Xmodel2(ip)
            Yview2(ip) = Zmodel2(ip)
            Zview2(ip) = Ymodel2(ip) + rlenb
        Next ip

    End Sub
    ''' <summary>
    ''' Leaves a 40-pixel margin on every side of the picture box for the drawing area.
    ''' </summary>
    Private Sub DrawAreaSet()
        Xlower = 40
        Xupper = PictureBox1.Width - 40
        Ylower = 40
        Yupper = PictureBox1.Height - 40
    End Sub
    ''' <summary>
    ''' Draws the still model into gr. Parameter edits are read first and the material filter
    ''' applied. When InitFlag is 0 the extents are measured, and the model is re-centred with a
    ''' fresh transform unless a zoom is in progress. When KparamChange is set it reprojects, sets
    ''' the scale from the model and all animation frames, and redoes the hidden-face work. Faces
    ''' are drawn in every case, using whatever screen coordinates were last computed.
    ''' </summary>
    Private Sub DrawExecute(ByRef gr As Graphics)
        Dim Fxx As String
        Dim ie, ne, nx As Integer
        Dim dpix, dpiy As Single
        Dim xa, xb, ya, yb As Single
        Dim dx, dy As Single
        'グラフィックスオブジェクトの解像度を取得する
        dpix = gr.DpiX
        dpiy = gr.DpiY
        '作画の有効範囲
        dx = Xupper - Xlower
        dy = Yupper - Ylower

        TextInputAll()
        ' KdispMat > 0 keeps only elements of that material, < 0 hides that material, and 0 shows
        ' all. Flags are only ever cleared here; Button3 restores them.
        If Nmat > 1 And KdispMat <> 0 Then
            If KdispMat > 0 Then
                For ne = 1 To Nelem
                    If NumMat(ne) <> KdispMat Then KdrawElem(ne) = 0
                Next ne
            Else
                nx = -KdispMat
                For ne = 1 To Nelem
                    If NumMat(ne) = nx Then KdrawElem(ne) = 0
                Next ne
            End If
        End If

        If InitFlag = 0 Then
            AxisCheck(KE1, KE2, xa, AxisMax, AxisMin, Xdata, Ydata, Zdata)
            '最大寸法ベクトルを評価長に設定
            If Rlenmax = 0 Then Rlenmax = xa

            If KmouseDrag = 0 Then
                For ie = 1 To 3
                    CenterPos(ie) = 0.5 * (AxisMin(ie) + AxisMax(ie))
                Next ie

                For ne = 1 To Npoint
                    Xmodel(ne) = Xdata(ne) - CenterPos(1)
                    Ymodel(ne) = Ydata(ne) - CenterPos(2)
                    Zmodel(ne) = Zdata(ne) - CenterPos(3)
                Next ne

                Eyeh = Rlenmax * HFactor              '最大寸法の倍率
                ' The view restarts from a rotation of ZRotate about Z, and TmatAcalc(0) makes it
                ' the start of the accumulated matrix used for animation frames.
                TmatrixCalD(0, 0, ZRotate, TransMat)
                TmatAcalc(0)
                ModelTrans(Npoint, Xmodel, Ymodel, Zmodel)
            End If

            Fxx = "X座標 " + Str(AxisMin(1)) + "～" + Str(AxisMax(1))
            Fxx = Fxx + "    Y座標 " + Str(AxisMin(2)) + "～" + Str(AxisMax(2))
            Fxx = Fxx + "    Z座標 " + Str(AxisMin(3)) + "～" + Str(AxisMax(3))
            Label12.Text = Fxx
        End If

        If KparamChange > 0 Then
            '表示パラメータが変化した場合だけ
            If KparamChange = 1 Then
                ' Only a value of 1 refreshes the eye height; a rotation sets 2 and so keeps the
                ' eye where it was.
                Eyeh = Rlenmax * HFactor              '最大寸法の倍率
            End If
            Rlenmodel = Rlenmax * DistFactor      '評価長さの倍率
            '座標変換（スクリーン座標系）
            CoordiChange(Rlenmodel)
            RlenScreen = 0.8 * Rlenmax
            '透視計算
            PerspecCalc(KE1, KE2, RlenScreen, Xview, Yview, Zview, _
                       Xscreen, Yscreen)
            'スクリーン上の座標最大値
            AxisCheckS(KE1, KE2, XaxisMin, XaxisMax, YaxisMin, YaxisMax, Xscreen, Yscreen)
            '時系列の最大変位点
            CfileCheckU(Fy, xb, xa, yb, ya)
            If xb < XaxisMin Then XaxisMin = xb
            If xa > XaxisMax Then XaxisMax = xa
            If yb < YaxisMin Then YaxisMin = yb
            If ya > YaxisMax Then YaxisMax = ya
            '図の作成
            DrawScale(dpix, dpiy, dx, dy, XaxisMin, XaxisMax, YaxisMin, YaxisMax)
            '面の非表示部削除チェック
            If KindRot = 0 Then
                ' Reallocating KSelem discards the face flags from the previous view before
                ' InnerCheck2 fills them again.
                ReDim KSelem(Nelem, 6)

                InnerCheck2(KE1, KE2)
            Else
                OuterReset(KE1, KE2)
            End If
            If KrearTreat > 0 Then
                'まわり込み処理
                EyeCheck(KE1, KE2)
                SurfSort(KE1, KE2)
            End If
        End If

        ' Runs even when nothing changed, so a plain redraw reuses the last Xscreen and Yscreen.
        SurfaceDraw(gr, KE1, KE2, 1)
        KparamChange = 0
        KindRot = 0
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Draws one animation frame: current Tdisp displacements scaled by DispRatio are added to the
    ''' centred nodes, the accumulated TransMatA is applied, and the result is projected and drawn
    ''' with the face order last computed by DrawExecute. It overwrites Xmodel, Ymodel, Zmodel and
    ''' Xscreen, Yscreen, which DrawExecute rebuilds only when it re-centres.
    ''' </summary>
    Private Sub DrawExecute2(ByRef gr As Graphics, ByVal deltamax As Single)  '全ケースの事前変位量のチェック
        Dim np As Integer
        Dim xf As New Font("ＭＳ ゴシック", 9)
        Dim fb As Brush = New SolidBrush(Color.Black)
        Dim FX As String
        Dim RotA(2), RotB(2) As Single

        TextInputAll()
        '透視変換する点を設定
        For np = 1 To Npoint
            Xmodel(np) = Xdata(np) - CenterPos(1) + DispRatio * Tdisp(np, 1)
            Ymodel(np) = Ydata(np) - CenterPos(2) + DispRatio * Tdisp(np, 2)
            Zmodel(np) = Zdata(np) - CenterPos(3) + DispRatio * Tdisp(np, 3)
        Next np
        '座標変換
        ModelTransA(Npoint)
        CoordiChange(Rlenmodel)
        '透視計算
        PerspecCalc(KE1, KE2, 0.8 * Rlenmax, Xview, _
                 Yview, Zview, Xscreen, Yscreen)
        '表面の作画
        SurfaceDraw2(gr, KE1, KE2, 1)
        '最大変位点等を表示
        FX = "作画範囲の最大変位量＝" + Str(deltamax)
        If KAnal = 0 Then
            FX = FX + "   時間No." + Str(Kstep)
            FX = FX + "    時間" + Str(TimeNew)
        Else
            FX = FX + "   角度No." + Str(Kstep)
            FX = FX + "    角度" + Str(AngleN)
        End If
        gr.DrawString(FX, xf, fb, 10, 10)
        xf.Dispose() : fb.Dispose()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Draws the dashed selection frame between Xmouse(1..2) and Ymouse(1..2). DrawReversibleFrame
    ''' takes screen coordinates, hence the PointToScreen conversion. Because the frame is
    ''' reversible, drawing the same rectangle a second time removes it, which MouseMove relies on.
    ''' </summary>
    Private Sub DrawFocusRect2()
        Dim rectFocus As Rectangle
        Dim p1, p2 As Point

        '２次元の範囲
        If Xmouse(1) <= Xmouse(2) Then
            p1.X = CInt(Xmouse(1))
            p2.X = CInt(Xmouse(2))
        Else
            p1.X = CInt(Xmouse(2))
            p2.X = CInt(Xmouse(1))
        End If
        If Ymouse(1) <= Ymouse(2) Then
            p1.Y = CInt(Ymouse(1))
            p2.Y = CInt(Ymouse(2))
        Else
            p1.Y = CInt(Ymouse(2))
            p2.Y = CInt(Ymouse(1))
        End If
        'スクリーン座標系に変換
        Dim p1S, p2S As Point
        p1S = PictureBox1.PointToScreen(p1)
        p2S = PictureBox1.PointToScreen(p2)
        '矩形範囲
        rectFocus.X = p1S.X
        rectFocus.Y = p1S.Y
        rectFocus.Width = p2S.X - p1S.X
        rectFocus.Height = p2S.Y - p1S.Y
        ControlPaint.DrawReversibleFrame(rectFocus, Color.DarkGray, FrameStyle.Dashed)

    End Sub
    ''' <summary>
    ''' Renders the still view into PicImage, shows it in PictureBox1, and then sets InitFlag to 2
    ''' so later draws keep the centre and compare parameter edits.
    ''' </summary>
    Private Sub InitDrawExe()
        Dim gr As Graphics
        PictureBox1.Image = PicImage       '描画先をPictureBox1に変更する
        'Graphicsオブジェクトの作成
        gr = Graphics.FromImage(PictureBox1.Image)
        '画面クリア
        gr.Clear(Color.White)
        DrawExecute(gr)
        InitFlag = 2        'メニュー選択時は全要素を計算
        gr.Dispose()
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Applies TransMatA in place to the first nb model points: rows 1-3 give the rotated
    ''' coordinates and column 4 adds the translation, while row 4 is not used.
    ''' </summary>
    Private Sub ModelTransA(ByVal nb As Integer)
        Dim ip, i, n As Integer
        Dim xx, Xxw(3) As Single

        For ip = 1 To nb
            ' The point is copied into Xxw first because Xmodel(ip) is overwritten before Ymodel
            ' and Zmodel are computed from the old values.
            Xxw(1) = Xmodel(ip)
            Xxw(2) = Ymodel(ip)
            Xxw(3) = Zmodel(ip)
            For n = 1 To 3
                xx = 0
                For i = 1 To 3
                    xx = xx + TransMatA(n, i) * Xxw(i)
                Next i
                xx = xx + TransMatA(n, 4)
                Select Case n
                    Case 1
                        Xmodel(ip) = xx
                    Case 2
                        Ymodel(ip) = xx
                    Case 3
                        Zmodel(ip) = xx
                End Select
            Next n
        Next ip
    End Sub
    ''' <summary>
    ''' Fills the polygon in Xdraw/Ydraw (1-based, ncount points) with colorx, then outlines it with
    ''' myPen when kind &gt; 0. The fill runs first so the outline stays visible.
    ''' </summary>
    Private Sub PaintExe2(ByRef gr As Graphics, ByRef myPen As System.Drawing.Pen, ByVal ncount As Integer, ByVal colorx As System.Drawing.Color, ByVal kind As Integer)
        Dim nx As Integer
        Dim myPoints(ncount - 1) As Point

        'ブラシの作成する。
        Dim myBrush As New SolidBrush(colorx)
        '多角形の頂点座標配列を作成
        For nx = 1 To ncount
            myPoints(nx - 1).X = CInt(Xdraw(nx))
            myPoints(nx - 1).Y = CInt(Ydraw(nx))

        Next nx
        '多角形を描画
        gr.FillPolygon(myBrush, myPoints)
        myBrush.Dispose()
        '枠の作画
        If kind > 0 Then
            gr.DrawPolygon(myPen, myPoints)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the still view in PicImage, then copies the bitmap straight onto the control
    ''' surface so it appears without waiting for a repaint.
    ''' </summary>
    Private Sub ReDrawExe()
        Dim gr As Graphics
        Dim grv As Graphics
        Dim j, i As Integer

        gr = Graphics.FromImage(PictureBox1.Image)
        gr.Clear(Color.White)
        DrawExecute(gr)
        gr.Dispose()

        grv = PictureBox1.CreateGraphics()
        j = PicImage.Width
        i = PicImage.Height

        grv.Clear(Color.White)

        grv.DrawImage(PicImage, 0, 0, j, i)
        grv.Dispose()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Builds the JPEG name for image number knum: 0 gives fb.jpg, 1 to 9999 add a four-digit
    ''' suffix (7 gives fb_0007.jpg, 123 gives fb_0123.jpg). From 10000 up it sets kh to -1, warns
    ''' and leaves fxb unchanged, and the caller stops saving.
    ''' </summary>
    Private Sub SfileName(ByVal fb As String, ByRef fxb As String, _
                            ByRef kh As Integer, ByVal knum As Integer)
        Dim fx As String
        kh = 0

        If knum = 0 Then
            fxb = fb + ".jpg"
            Exit Sub
        End If
        If knum < 10 Then
            fx = "_000" + LTrim(Str(knum))
        ElseIf knum < 100 Then
            fx = "_00" + LTrim(Str(knum))
        ElseIf knum < 1000 Then
            fx = "_0" + LTrim(Str(knum))
        ElseIf knum < 10000 Then
            fx = "_" + LTrim(Str(knum))
        Else
            kh = -1
            fx = "画像枚数オーバーのため、出力終了！"
            MsgBox(fx, MsgBoxStyle.OkOnly, "画像数エラー")
            Label7.Visible = False
            Exit Sub
        End If
        fxb = fb + fx + ".jpg"
    End Sub
    ''' <summary>
    ''' Draws faces with black outlines. With KrearTreat &gt; 0 it fills only the NSdraw faces
    ''' listed in KEorder/KSorder, in that order, so a later face paints over an earlier one.
    ''' Otherwise it outlines all six faces of each element in k1..k2 whose KdrawElem is positive.
    ''' </summary>
    Private Sub SurfaceDraw(ByRef gr As Graphics, ByVal k1 As Integer, ByVal k2 As Integer, _
                                    ByVal kind As Integer)
        Dim i, k, np, ksh, npall, ie, ks, ne As Integer
        Dim xa, xb As Single
        Dim ya, yb As Single

        Select Case KindElem
            Case 0
                ksh = 6
                ' Each face passed to SurfaceSet has eight points, which KsurfPoint holds as node
                ' numbers.
                npall = 8           '面の頂点数
        End Select
        If KrearTreat > 0 Then
            '後ろ面削除した場合
            For i = 1 To NSdraw
                ie = KEorder(i)
                ks = KSorder(i)
                If KindElem = 0 Then
                    SurfaceSet(ie, ks, KsurfPoint)
                End If
                For k = 1 To npall
                    ks = KsurfPoint(k)
                    xa = Xscreen(ks)
                    ya = Yscreen(ks)
                    XYCalc(xa, ya)
                    Xdraw(k) = xa
                    Ydraw(k) = ya
                Next k
                PaintExe(gr, npall, Color.White, kind)
            Next i
            Exit Sub
        End If
        '後ろ面削除しない場合
        For ne = k1 To k2
            If KdrawElem(ne) > 0 Then
                '各要素の各面
                For k = 1 To ksh
                    If KindElem = 0 Then
                        SurfaceSet(ne, k, KsurfPoint)
                    End If
                    '始点処理
                    ks = KsurfPoint(npall)
                    xa = Xscreen(ks)
                    ya = Yscreen(ks)
                    XYCalc(xa, ya)
                    For np = 1 To npall
                        ks = KsurfPoint(np)
                        xb = Xscreen(ks)
                        yb = Yscreen(ks)
                        XYCalc(xb, yb)
                        gr.DrawLine(System.Drawing.Pens.Black, xa, ya, xb, yb)
                        xa = xb
                        ya = yb
                    Next np
                Next k
            End If
        Next ne

    End Sub
    ''' <summary>
    ''' Same drawing as SurfaceDraw, but with a blue pen of width LineWidth and PaintExe2, and it is
    ''' used for animation frames.
    ''' </summary>
    Private Sub SurfaceDraw2(ByRef gr As Graphics, ByVal k1 As Integer, ByVal k2 As Integer, _
                                    ByVal kind As Integer)
        Dim i, k, np, ksh, npall, ie, ks, ne As Integer
        Dim xa, xb As Single
        Dim ya, yb As Single
        Dim myPen As New System.Drawing.Pen(System.Drawing.Color.Blue)
        myPen.Width = LineWidth
        Select Case KindElem
            Case 0
                ksh = 6
                npall = 8           '面の頂点数
        End Select
        If KrearTreat > 0 Then
            '後ろ面削除した場合
            For i = 1 To NSdraw
                ie = KEorder(i)
                ks = KSorder(i)
                If KindElem = 0 Then
                    SurfaceSet(ie, ks, KsurfPoint)
                End If

                For k = 1 To npall
                    ks = KsurfPoint(k)
                    xa = Xscreen(ks)
                    ya = Yscreen(ks)
                    XYCalc(xa, ya)

                    Xdraw(k) = xa
                    Ydraw(k) = ya
                Next k
                PaintExe2(gr, myPen, npall, Color.White, kind)

            Next i
        Else
            '後ろ面削除しない場合
            For ne = k1 To k2
                If KdrawElem(ne) > 0 Then
                    '各要素の各面
                    For k = 1 To ksh
                        If KindElem = 0 Then
                            SurfaceSet(ne, k, KsurfPoint)
                        End If
                        '始点処理
                        ks = KsurfPoint(npall)
                        xa = Xscreen(ks)
                        ya = Yscreen(ks)
                        XYCalc(xa, ya)

                        For np = 1 To npall
                            ks = KsurfPoint(np)
                            xb = Xscreen(ks)
                            yb = Yscreen(ks)
                            XYCalc(xb, yb)

                            gr.DrawLine(myPen, xa, ya, xb, yb)
                            xa = xb
                            ya = yb
                        Next np
                    Next k
                End If
            Next ne
        End If

        myPen.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the closed outline of the face already stored in Xdraw/Ydraw, starting from the last
    ''' point so the loop closes.
    ''' </summary>
    Private Sub SurfLineDraw(ByRef gr As Graphics)
        Dim i, npall As Integer
        Dim x1, xn As Single
        Dim y1, yn As Single

        Select Case KindElem
            Case 0
                npall = 8           '面の頂点数
        End Select
        x1 = Xdraw(npall)
        y1 = Ydraw(npall)

        For i = 1 To npall
            xn = Xdraw(i)
            yn = Ydraw(i)
            gr.DrawLine(System.Drawing.Pens.Black, x1, y1, xn, yn)
            x1 = xn
            y1 = yn
        Next i
    End Sub
    ''' <summary>
    ''' Writes the current view parameters back into their text boxes.
    ''' </summary>
    Private Sub TextDispAll()
        TextBox1.Text = LTrim(Str(DistFactor))
        TextBox2.Text = LTrim(Str(HFactor))
        TextBox3.Text = LTrim(Str(LineWidth))
        TextBox6.Text = LTrim(Str(KdispMat))
    End Sub
    ''' <summary>
    ''' Reads the view parameters from the text boxes. Non-numeric text gives 0 through Val, and
    ''' LineWidth is forced into 1..3. KdispMat above Nmat resets to 0 and is written back. Once
    ''' drawing has begun, a change in distance factor, height factor or material choice sets
    ''' KparamChange to 1; a change in line width alone does not.
    ''' </summary>
    Private Sub TextInputAll()
        Dim i, ix As Integer
        Dim tx As Single
        Dim Xput(2) As Single
        '入力値の格納
        If InitFlag > 0 Then
            Xput(1) = DistFactor
            Xput(2) = HFactor
            ix = KdispMat
        End If
        DistFactor = Val(TextBox1.Text)
        HFactor = Val(TextBox2.Text)
        LineWidth = Val(TextBox3.Text)
        If LineWidth < 1 Then
            LineWidth = 1
        ElseIf LineWidth > 3 Then
            LineWidth = 3
        End If
        KdispMat = Val(TextBox6.Text)
        If KdispMat > Nmat Then
            KdispMat = 0
            TextBox6.Text = LTrim(Str(KdispMat))
        End If
        '再描画必要かの判断
        If InitFlag > 0 Then
            'なぜか正しく変数比較できないのでシリアル化する
            If ix <> KdispMat Then KparamChange = 1
            For i = 1 To 2
                Select Case i
                    Case 1
                        tx = DistFactor
                    Case 2
                        tx = HFactor
                End Select
                If tx <> Xput(i) Then KparamChange = 1
            Next i
        End If

    End Sub
    ''' <summary>
    ''' Seconds elapsed from date1 to date2, computed from time of day with one whole day added when
    ''' the dates differ. For example 23:59:59.500 to 00:00:00.200 the next day gives 86400.2 −
    ''' 86399.5 = 0.7.
    ''' </summary>
    Private Function TimeLap(ByVal date1 As DateTime, ByVal date2 As DateTime) As Single
        Dim xa1, xa2 As Single

        xa2 = 0.0
        If date1.Date = date2.Date Then
        Else
            xa2 = 86400
        End If

        xa1 = 3600 * date1.Hour + 60 * date1.Minute + date1.Second
        xa1 = xa1 + 0.001 * date1.Millisecond
        xa2 = xa2 + 3600 * date2.Hour + 60 * date2.Minute + date2.Second
        xa2 = xa2 + 0.001 * date2.Millisecond
        TimeLap = xa2 - xa1
    End Function
    ''' <summary>
    ''' kind 0 starts the accumulated matrix over from TransMat; any other kind sets TransMatA =
    ''' TransMat × TransMatA, so the newest step is applied after all earlier ones.
    ''' </summary>
    Private Sub TmatAcalc(ByVal kind As Integer)
        Dim i, j, k As Integer
        Dim t(4, 4), xt As Single

        If kind = 0 Then
            For i = 1 To 4
                For j = 1 To 4
                    TransMatA(i, j) = TransMat(i, j)
                Next j
            Next i
        Else
            ' The product goes into t first because TransMatA is still being read while each entry
            ' is computed.
            For i = 1 To 4
                For j = 1 To 4
                    xt = 0
                    For k = 1 To 4
                        xt = xt + TransMat(i, k) * TransMatA(k, j)
                    Next k
                    t(i, j) = xt
                Next j
            Next i
            For i = 1 To 4
                For j = 1 To 4
                    TransMatA(i, j) = t(i, j)
                Next j
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Plays the animation on screen. One reader stays open for the whole run, and CfileInput1U
    ''' advances it frame by frame. Each selected step is drawn into a new bitmap the size of the
    ''' picture box, after waiting until TimeWait seconds have passed since its data began loading.
    ''' The close button is hidden until playback ends.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, _
                ByVal e As System.EventArgs) Handles Button1.Click       '開始

        Dim gr As Graphics
        gr = PictureBox1.CreateGraphics
        If KAnal = 0 Then
            Kmax = Int(TimeMax / DTime + 0.001)
        End If
        TimeWait = Val(TextBox7.Text)

        Button2.Enabled = False
        Button2.Visible = False

        Dim delta As Single
        Dim km, ksa, i As Integer
        Dim date1, date2 As DateTime

        Dim xgr As Graphics

        Dim sr As System.IO.StreamReader



        sr = New System.IO.StreamReader(Fy)
        If KAnal = 0 Then
            km = Kmax
        Else
            km = NdivCyc
        End If

        For ksa = 0 To km
            ' i is only updated for time-history data; for angle results it keeps its initial 0,
            ' so every angle step is played.
            If KAnal = 0 Then i = ksa Mod Nstep
            If i = 0 Or ksa = km Then
                If TimeWait > 0 Then date1 = Now
                Kstep = ksa
                CfileInput1U(Fy, delta, sr)

                If TimeWait > 0 Then
                    ' Busy-waits, measuring from before the frame was read, so reading time counts
                    ' toward the wait.
                    Do
                        date2 = Now
                    Loop Until TimeLap(date1, date2) > TimeWait
                End If

                ' Each frame gets a new bitmap of the current picture box size, in place of the last.
                PicImage.Dispose()
                PicImage = New Bitmap(PictureBox1.Width, PictureBox1.Height)
                '描画先とするImageオブジェクトを作成する
                PictureBox1.Image = PicImage
                'ImageオブジェクトのGraphicsオブジェクトを作成する
                xgr = Graphics.FromImage(PictureBox1.Image)
                xgr.Clear(Color.White)
                DrawExecute2(xgr, delta)
                xgr.Dispose()

            End If
        Next ksa
        sr.Close()
        gr.Dispose()
        Button2.Enabled = True
        Button2.Visible = True
        MsgBox("アニメーションが終了しました！", MsgBoxStyle.OkOnly, "動作終了")
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button2.Click   '中止
        Me.Close()
    End Sub

    ''' <summary>
    ''' Makes every element visible again and rebuilds the view from scratch with the default
    ''' 30-degree rotation.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button3.Click  '全要素描画
        Dim i As Integer

        KE1 = 1
        KE2 = Nelem
        For i = 1 To Nelem
            KdrawElem(i) = 1
        Next i
        InitFlag = 0
        KmouseDrag = 0
        KindRot = 0
        KparamChange = 1
        ZRotate = 30
        '標準
        InitDrawExe()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button4.Click  '再描画
        ' KE3DCut(1), which is non-zero after plane-cut settings, forces a full rebuild; otherwise
        ' the current view is just redrawn. The flag is then cleared.
        If KE3DCut(1) = 0 Then
            InitFlag = 2
            ZRotate = 0
        Else
            InitFlag = 0
            ZRotate = 30
            KparamChange = 1
        End If
        KmouseDrag = 0
        InitDrawExe()
        KE3DCut(1) = 0
    End Sub

    ''' <summary>
    ''' Restores default distance factor, height factor and line width in the text boxes and flags a
    ''' rebuild if either factor changed; the picture is not redrawn until the next draw. Xput and
    ''' xput name the same array because Visual Basic names ignore case.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button5.Click  '標準に設定
        Dim i As Integer
        Dim tx, xput(2) As Single
        '入力値の格納
        If InitFlag > 0 Then
            Xput(1) = DistFactor
            Xput(2) = HFactor
        End If
        DistFactor = 3
        HFactor = 2
        LineWidth = 1
        TextDispAll()
        '再描画必要かの判断
        'なぜか正しく変数比較できないのでシリアル化する
        For i = 1 To 2
            Select Case i
                Case 1
                    tx = DistFactor
                Case 2
                    tx = HFactor
            End Select
            If tx <> Xput(i) Then KparamChange = 1
        Next i
    End Sub

    ''' <summary>
    ''' Asks for the base JPEG name for saved frames. KfileOK is set only by the FileOk handler, so
    ''' a cancelled dialog leaves the previous Fx in place and shows a warning.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button6.Click    ' 保存ファイル設定
        Dim fh As String = ""
        FileName(Fm, fh)
        Fx = fh + ".jpg"

        KfileOK = 0
        SaveFileDialog1.Filter = "Jpegファイル(*.jpg)|*.jpg"
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.FileName = Fx
        SaveFileDialog1.CreatePrompt = True
        SaveFileDialog1.OverwritePrompt = True
        SaveFileDialog1.ShowDialog()
        If KfileOK > 0 Then
            Fx = SaveFileDialog1.FileName
        Else
            MsgBox("保存ファイル設定が未実施です！", MsgBoxStyle.OkOnly, "ファイル設定エラー")
        End If
    End Sub

    ''' <summary>
    ''' Saves the animation as a JPEG series into an offscreen bitmap. It uses the same frame
    ''' selection and shared reader as Button1, but does not wait between frames. Image k is named
    ''' by SfileName, so the first frame is base.jpg and later ones base_0001.jpg and so on. Fx is
    ''' set back to the base name at the end.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button7.Click  '保存開始

        Dim gr As Graphics

        Dim delta As Single
        Dim km, ksa, i, k, KK As Integer

        Dim Img As Bitmap
        Dim sr As System.IO.StreamReader
        Dim Fh, Fb As String

        Fh = ""
        Fb = ""
        Img = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        gr = Graphics.FromImage(Img)

        If Fx = "" Then
            MsgBox("保存ファイルが設定されていません！", MsgBoxStyle.OkOnly, "保存ファイルエラー")
            gr.Dispose() : Img.Dispose()
            Exit Sub
        End If

        ' FileName gives the base name in Fh, which is used to build each numbered file name.
        FileName(Fx, Fh)
        Fx = Fh + ".jpg"
        k = 0
        If KAnal = 0 Then
            Kmax = Int(TimeMax / DTime + 0.001)
        End If

        Button2.Enabled = False
        Button2.Visible = False
        Label7.Visible = True
        Me.Refresh()

        gr.DrawImage(Img, 0, 0, Img.Width, Img.Height)      '事前に枠図等を描画

        sr = New System.IO.StreamReader(Fy)
        If KAnal = 0 Then
            km = Kmax
        Else
            km = NdivCyc
        End If
        i = 0

        For ksa = 0 To km
            If KAnal = 0 Then i = ksa Mod Nstep
            If i = 0 Or ksa = km Then
                Kstep = ksa
                CfileInput1U(Fy, delta, sr)

                gr.Clear(Color.White)
                DrawExecute2(gr, delta)
                Application.DoEvents()

                SfileName(Fh, Fb, KK, k)
                If KK < 0 Then Exit For

                Fx = Fb
                Img.Save(Fx, System.Drawing.Imaging.ImageFormat.Jpeg)
                k = k + 1
            End If
        Next ksa
        sr.Close()
        Fx = Fh + ".jpg"
        Label7.Visible = False
        Button2.Enabled = True
        Button2.Visible = True
        MsgBox("スライドのファイル保存が終了しました！", MsgBoxStyle.OkOnly, "動作終了")
        gr.Dispose() : Img.Dispose()
    End Sub

    ''' <summary>
    ''' Switches between the working-area layout and a fixed 816 × 643 window with a 600 × 450
    ''' picture box. The bitmap is then recreated at the new size and redrawn with the current view
    ''' kept.
    ''' </summary>
    Private Sub Button8_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button8.Click      '標準・全画面切換
        If Kscreen = 0 Then
            Kscreen = 1
        Else
            Kscreen = 0
        End If
        OptFileOut()
        If Kscreen = 0 Then
            DesktopBounds = Screen.PrimaryScreen.WorkingArea
            ' The picture box leaves 200 pixels of width and 152 of height for the controls, the
            ' same margins ResizeEnd uses.
            PictureBox1.Size = New Size(ClientSize.Width - 200, ClientSize.Height - 152)
        Else
            SetDesktopBounds(0, 0, 816, 643)
            PictureBox1.Size = New Size(600, 450)
        End If
        '再描画を指示
        InitFlag = 2
        KmouseDrag = 0
        KindRot = 1
        KparamChange = 1
        ZRotate = 0
        DrawAreaSet()
        PicImage = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        InitDrawExe()
    End Sub

    ''' <summary>
    ''' Returns to the home view: re-centres the model and restarts the transform from a 30-degree
    ''' rotation.
    ''' </summary>
    Private Sub Button9_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Button9.Click    'ホーム

        ZRotate = 30
        InitFlag = 0
        KmouseDrag = 0
        KindRot = 1
        KparamChange = 1
        InitDrawExe()
    End Sub
    Private Sub Button10_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles Button10.Click    '面切断設定

        ' Opens the plane-cut settings window; Button4 later checks KE3DCut to decide whether a
        ' full rebuild is needed.
        Dim fm As New E3DPlaneCut()
        fm.Show()

    End Sub

    ''' <summary>
    ''' A left press strictly inside the picture box starts either a rotation drag (Shift held, both
    ''' drag points set to the press point) or a zoom rectangle (KmouseDrag 1).
    ''' </summary>
    Private Sub PictureBox1_MouseDown(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown

        If e.Button = MouseButtons.Left Then
            If KeyShift > 0 Then
                If e.X > 0 And e.Y > 0 And e.X < PictureBox1.Width And e.Y < PictureBox1.Height Then
                    Xmb = e.X
                    Ymb = e.Y

                    Xmouse(1) = Xmb
                    Ymouse(1) = Ymb
                    Xmouse(2) = Xmb
                    Ymouse(2) = Ymb
                End If
            Else

                If e.X > 0 And e.Y > 0 And e.X < PictureBox1.Width And e.Y < PictureBox1.Height Then
                    Xmb = e.X
                    Ymb = e.Y
                    Xmouse(1) = Xmb
                    Ymouse(1) = Ymb

                    KmouseDrag = 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' During a Shift drag only the end point is tracked. During a zoom drag the previous frame is
    ''' erased when KmouseDrag is 2, the corners are stored sorted, and a new frame is drawn,
    ''' leaving KmouseDrag at 2.
    ''' </summary>
    Private Sub PictureBox1_MouseMove(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        Dim sx As Integer

        If e.Button = MouseButtons.Left Then
            If KeyShift > 0 Then
                If e.X <> Xmb Or e.Y <> Ymb Then
                    If e.X > 0 And e.Y > 0 And e.X < PictureBox1.Width And e.Y < PictureBox1.Height Then
                        Xmb = e.X
                        Ymb = e.Y
                        Xmouse(2) = Xmb
                        Ymouse(2) = Ymb
                    End If
                End If
            Else
                If e.X <> Xmb Or e.Y <> Ymb Then

                    If e.X > 0 And e.Y > 0 And e.X < PictureBox1.Width And e.Y < PictureBox1.Height Then
                        If KmouseDrag > 1 Then
                            DrawFocusRect2()
                            KmouseDrag = 1
                        End If
                        Xmb = e.X
                        Ymb = e.Y
                        Xmouse(2) = Xmb
                        Ymouse(2) = Ymb
                        ' After sorting, Xmouse(1) and Ymouse(1) hold the smaller values, so the
                        ' anchor point can change when the drag crosses it.
                        If Xmouse(1) > Xmouse(2) Then
                            sx = CInt(Xmouse(1))
                            Xmouse(1) = Xmouse(2)
                            Xmouse(2) = sx
                        End If
                        If Ymouse(1) > Ymouse(2) Then
                            sx = CInt(Ymouse(1))
                            Ymouse(1) = Ymouse(2)
                            Ymouse(2) = sx
                        End If
                        XYfocus.X = CInt(Xmouse(1))
                        XYfocus.Y = CInt(Ymouse(1))
                        XYfocus.Width = CInt(Xmouse(2) - Xmouse(1))
                        XYfocus.Height = CInt(Ymouse(2) - Ymouse(1))
                        DrawFocusRect2()
                        KmouseDrag = 2
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends a drag. With Shift, a drag of more than 50 pixels in either direction becomes a view
    ''' step chosen by where it happened; the step is folded into TransMatA and the view redrawn.
    ''' Without Shift, the focus frame is erased and the user may zoom to the elements inside the
    ''' rectangle; otherwise the picture is just redrawn.
    ''' </summary>
    Private Sub PictureBox1_MouseUp(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        Dim i, rx, ry, k1, KE1X, KE2X, Kdisp() As Integer
        Dim xc1, xd1, yc1, yd1, dznew, tx, Zangle As Single
        Dim TRT(4, 4) As Single
        Dim gr As Graphics

        gr = PictureBox1.CreateGraphics()

        If e.Button = MouseButtons.Left Then
            If KeyShift > 0 Then
                KindRot = 1
                InitFlag = 2

                '移動領域を縦，横の移動量のしきい値を50以内の範囲に設定
                rx = Xmouse(2) - Xmouse(1)
                ry = Ymouse(2) - Ymouse(1)

                ' Drags within 50 pixels both ways are ignored, and the start point is kept, so a
                ' longer drag can still follow.
                If Math.Abs(rx) > 50 Or Math.Abs(ry) > 50 Then
                    'マウスドラッグ移動量
                    xc1 = 0.2 * PictureBox1.Width
                    xd1 = 0.8 * PictureBox1.Width
                    yc1 = 0.2 * PictureBox1.Height
                    yd1 = 0.8 * PictureBox1.Height
                    ' Both end points in the top or bottom 20% band rotate about Z by 3 degrees
                    ' per 50 pixels of horizontal travel; a 100-pixel drag gives 6.
                    If Ymouse(1) < yc1 And Ymouse(2) < yc1 Or Ymouse(1) > yd1 And Ymouse(2) > yd1 Then
                        '縦方向の移動
                        dznew = 3 * rx / 50
                        TmatrixCalD(0, 0, dznew, TransMat)

                        ModelTrans(Npoint, Xmodel, Ymodel, Zmodel)

                    ElseIf Xmouse(1) < xc1 And Xmouse(2) < xc1 Or Xmouse(1) > xd1 And Xmouse(2) > xd1 Then
                        '横方向の移動
                        TmatrixCalD(3 * ry / 50, 0, 0, TransMat)

                        ModelTrans(Npoint, Xmodel, Ymodel, Zmodel)
                    Else
                        '回転
                        Tx = Xmouse(1) + Xmouse(2)
                        If Ymouse(1) + Ymouse(2) < PictureBox1.Height Then
                            If Tx < PictureBox1.Width Then
                                '第１象限
                                i = 2
                            Else
                                '第２象限
                                i = 1
                            End If
                        ElseIf Tx < PictureBox1.Width Then
                            '第３象限
                            i = 3
                        Else
                            '第４象限
                            i = 4
                        End If
                        RotateCalc(i, Zangle)
                        If i > 0 Then
                            ' EyeAngle is the elevation of the eye in degrees, atan(Eyeh /
                            ' Rlenmodel); equal values give 45.
                            EyeAngle = Math.Atan(Eyeh / Rlenmodel) * 180 / 3.141593F
                            ' Tilts by 90 − EyeAngle, rotates by Zangle about Z, then tilts back,
                            ' so the Z rotation happens in a frame aligned with the line of sight.
                            TmatrixCalE(90 - EyeAngle, 0, 0, TransMat)

                            TmatrixCalD(0, 0, Zangle, TRT)
                            TmatMulti(TransMat, TRT)

                            TmatrixCalE(EyeAngle - 90, 0, 0, TransMat)
                            TmatMulti(TRT, TransMat)

                            ModelTrans(Npoint, Xmodel, Ymodel, Zmodel)
                        Else
                            Exit Sub
                        End If
                    End If
                    ' Adds this step to TransMatA so animation frames, built from raw node data,
                    ' show the same orientation.
                    TmatAcalc(1)
                    KparamChange = 2
                    InitDrawExe()

                    Xmouse(1) = Xmouse(2)
                    Ymouse(1) = Ymouse(2)

                End If
            Else

                'フォーカス矩形を消去
                k1 = 0
                KindRot = 0
                DrawFocusRect(gr)

                '要素の再検索
                xc1 = Xmouse(1)
                yc1 = Ymouse(1)
                xd1 = Xmouse(2)
                yd1 = Ymouse(2)

                If e.Button = MouseButtons.Left Then
                    '押された左マウスボタン、左マウス　選択領域を拡大
                    If MsgBox("選択領域を拡大しますか？", MsgBoxStyle.YesNo, "画像の拡大") = MsgBoxResult.Yes Then
                        Xmouse(1) = xc1
                        Ymouse(1) = yc1
                        Xmouse(2) = xd1
                        Ymouse(2) = yd1
                        MouseCalc()
                        KE1X = KE1
                        KE2X = KE2
                        ' The visibility flags of the current range are saved so they can be
                        ' restored if the rectangle holds no element (ElemSearch leaves KE1 below
                        ' 1).
                        ReDim Kdisp(Nelem)
                        For i = KE1X To KE2X
                            Kdisp(i) = KdrawElem(i)
                        Next i
                        ElemSearch(KE1, KE2, Xscreen, Yscreen)
                        If KE1 < 1 Then
                            MsgBox("拡大する要素がありません！", MsgBoxStyle.OkOnly, "操作エラー")
                            KE1 = KE1X
                            KE2 = KE2X
                            For i = KE1X To KE2X
                                KdrawElem(i) = Kdisp(i)
                            Next i
                        Else
                            k1 = 1
                        End If
                    End If
                End If
                If k1 = 0 Then
                    ReDrawExe()
                Else
                    ' KmouseDrag 1 with InitFlag 0 makes DrawExecute measure the new range while
                    ' keeping the centre and orientation.
                    KmouseDrag = 1
                    InitFlag = 0
                    '表示範囲が変わるので、元の作図データは削除する
                    KparamChange = 1
                    PicImage = New Bitmap(PictureBox1.Width, PictureBox1.Height)
                    InitDrawExe()
                End If
                KmouseDrag = 0
            End If
        End If


        gr.Dispose()
    End Sub

    ''' <summary>
    ''' Shift state is tracked here and read by the picture box mouse handlers.
    ''' </summary>
    Private Sub FEM3VRPos9_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (e.Modifiers And Keys.Shift) = Keys.Shift Then
            KeyShift = 1
        End If
    End Sub
    Private Sub FEM3VRPos9_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        KeyShift = 0
    End Sub
    ''' <summary>
    ''' Sizes the work arrays for Npoint nodes, lays out the window, and sets default parameters. It
    ''' then scans every animation frame once to get the displacement scale DispRatio. A read
    ''' failure closes the form. Finally it draws the first view with the default 30-degree
    ''' rotation.
    ''' </summary>
    Private Sub FEM3VRPos9_Load(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles MyBase.Load

        ' Arrays are indexed 1..Npoint, so ReDim with Npoint gives one spare slot at index 0.
        ReDim Xmouse(2), Ymouse(2), Xmodel2(Npoint), Ymodel2(Npoint), Zmodel2(Npoint)
        ReDim Xscreen2(Npoint), Yscreen2(Npoint), Xview2(Npoint), Yview2(Npoint), Zview2(Npoint)

        If Kscreen = 0 Then
            DesktopBounds = Screen.PrimaryScreen.WorkingArea
            PictureBox1.Size = New Size(ClientSize.Width - 200, ClientSize.Height - 152)
        Else
            SetDesktopBounds(0, 0, 816, 643)
            PictureBox1.Size = New Size(600, 450)
        End If
        Label7.Visible = False
        Label1.Text = Title
        If KAnal = 0 Then
            Label16.Text = "時間ステップの待ち時間（秒）"
        Else
            Label16.Text = "角度ステップの待ち時間（秒）"
        End If
        KrearTreat = 1
        RadioButton2.Checked = True
        Rlenmax = 0
        ' A DistFactor of 0 means the parameters have never been set, so defaults are used;
        ' otherwise values from an earlier session are kept.
        If DistFactor = 0 Then
            DistFactor = 3
            HFactor = 2
        End If
        LineWidth = 1
        TextDispAll()
        TimeWait = 0.1
        TextBox7.Text = Str(TimeWait)

        If KAnal = 0 Then Kmax = Int(TimeMax / DTime + 0.001)
        Dim delta As Single
        Dim kerr As Integer
        kerr = 0
        Try
            CfileInput2U(Fy, delta)
        Catch ex As Exception
            kerr = -1
        End Try
        If kerr < 0 Then
            MsgBox("結果ファイルの読み込みでエラーになりました！", MsgBoxStyle.OkOnly, "データエラー")
            Me.Close()
            Exit Sub
        End If
        DispRateAnim(DispRatio, delta)
        TextBox4.Text = Str(DispRatio)

        ReDim Xnew(Npoint), Ynew(Npoint), Znew(Npoint)

        KmouseDrag = 0
        InitFlag = 0
        KparamChange = 1
        KindRot = 0
        ZRotate = 30

        DrawAreaSet()
        PicImage = New Bitmap(PictureBox1.Width, PictureBox1.Height)

        InitDrawExe()
    End Sub

    ''' <summary>
    ''' Turns off hidden-face treatment; takes effect on the next draw that rebuilds the projection.
    ''' </summary>
    Private Sub RadioButton1_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles RadioButton1.Click     'なし
        KrearTreat = 0
    End Sub

    Private Sub RadioButton2_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles RadioButton2.Click     '有り
        KrearTreat = 1
    End Sub

    ''' <summary>
    ''' Ignored until the first draw has set InitFlag. The window is held to at least 816 × 643,
    ''' then the picture box and bitmap are resized and the view redrawn with the current
    ''' orientation.
    ''' </summary>
    Private Sub FEM3VRPos9_ResizeEnd(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles MyBase.ResizeEnd
        Dim gr As Graphics

        If InitFlag > 0 Then
            If Me.Width < 816 Then Me.Width = 816
            If Me.Height < 643 Then Me.Height = 643
            PictureBox1.Size = New Size(ClientSize.Width - 200, ClientSize.Height - 152)
            '再描画を指示
            InitFlag = 2
            KparamChange = 1
            KindRot = 1
            PicImage = New Bitmap(PictureBox1.Width, PictureBox1.Height)
            '描画先をPictureBox1に変更する
            PictureBox1.Image = PicImage
            'Graphicsオブジェクトの作成
            gr = Graphics.FromImage(PictureBox1.Image)
            DrawAreaSet()
            '画面クリア
            gr.Clear(Color.White)
            DrawExecute(gr)
            gr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the user confirms the dialog, which is how Button6 tells confirmation from
    ''' cancel.
    ''' </summary>
    Private Sub SaveFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk
        KfileOK = 1
    End Sub

    Private Sub Button11_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Button11.Click     '説明
        Dim fm As New MouseShift()
        fm.Show()
    End Sub

    ''' <summary>
    ''' Applies the displacement magnification typed in TextBox4 and rebuilds the view with
    ''' re-centring, so the scale is computed again with the new DispRatio.
    ''' </summary>
    Private Sub Button12_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Button12.Click     '更新
        DispRatio = Val(TextBox4.Text)
        KmouseDrag = 0
        InitFlag = 0
        KparamChange = 1
        KmousePoint = 0
        MsgBox("変位作画の倍率を更新しました。", MsgBoxStyle.OkOnly, "変更実施")
        InitDrawExe()
    End Sub

End Class
