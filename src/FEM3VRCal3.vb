''' <summary>
''' Runs a 3D finite-element vibration analysis of 20-node solid elements when the form loads,
''' showing progress on the form and writing results through SwK. The load handler calls everything
''' in a fixed order: boundary conditions and numbering (InitBase), band width and sparse pattern
''' (BandWidth, InitialSet2S), element assembly into Tk, an optional static solve whose
''' displacements go to TfS, removal of nonzero prescribed displacements, and Newmark time stepping.
''' All matrices share one compressed lower-triangular layout: Krowpos gives each row's start in
''' Jcolnum, Tk, RKmatrix and Cmatb, columns ascend within a row, and the diagonal is the row's last
''' entry. Lcomp maps each global degree of freedom, Ndim*(node-1)+direction, to its effective row,
''' or to 0 when that freedom is removed. The dynamic part is either a time history (KAnal 0) or a
''' steady-state frequency response, found by repeating whole periods until the peak displacement
''' settles.
''' </summary>
Public Class FEM3VRCal3
    'パラメーター関係
    'KindTime：時間四捨五入の種類
    'KVibOff：振動解析用変位、速度、加速度をＯＦＦにする場合=1（0:通常）
    'Mband：保存バンドマトリックス幅（MB）
    'Nbound：境界条件の数
    'NbTime：時間四捨五入の桁数
    'Neff：有効な節点単位のマトリックス要素数
    'NumEff：スタックインデックスを考慮したマトリックス要素数

    Dim SwK As System.IO.StreamWriter
    Dim KindTime As Integer, KVibOff As Integer, Mband As Integer
    Dim Nbound As Integer, NbTime As Integer, Neff As Integer, NumEff As Integer
    ''' <summary>
    ''' Beta is the Newmark parameter, set to 0.25 before stepping. DeltaMax is the largest checked
    ''' displacement in the current frequency cycle and DeltaMaxb the one from the cycle before; the
    ''' two are compared for convergence. RKmax, RMmax and Cmax only feed the report header.
    ''' </summary>
    Dim Beta As Single, Cmax As Single, DeltaMax As Single, DeltaMaxb As Single, RKmax As Single, RMmax As Single
    ''' <summary>
    ''' Jcolnum holds the column of each stored entry, ascending within a row. KAccSet and KcheckP
    ''' are per-effective-row flags: 1 means the acceleration is prescribed, or the row is left out
    ''' of the convergence check.
    ''' </summary>
    Dim Jcolnum() As Integer, Jdirect(,) As Integer, KAccSet() As Integer, KcheckP() As Integer
    ''' <summary>
    ''' KCLvib lists the effective rows of excited directions when accelerations are prescribed, and
    ''' KDispSet flags rows whose displacement is prescribed. The arrays sized 3 keep peaks per X, Y
    ''' and Z for the final summary.
    ''' </summary>
    Dim KCLvib() As Integer, KDispMax(3) As Integer, KDispSet() As Integer, KFLvibMax(3) As Integer
    ''' <summary>
    ''' Krowpos(r) is the first stored index of row r, and Krowpos(r+1)-1 is its diagonal, so the
    ''' array needs one slot past the last row. Nrest holds constrained node numbers in ascending
    ''' order. Nw counts the elements that meet at each node, for stress averaging.
    ''' </summary>
    Dim Krowpos() As Integer, KStMax(10) As Integer, Lcomp() As Integer, Nrest() As Integer, Nw() As Integer
    ''' <summary>
    ''' Suffix 0 is the state at the start of a cycle (frequency response only), 1 the state at the
    ''' start of the step, and 2 the state being computed. NewStep moves 2 into 1.
    ''' </summary>
    Dim Accel0() As Double, Accel1() As Double, Accel2() As Double, B(,) As Double, Cmatb() As Single, D(,) As Double
    ''' <summary>
    ''' Dd holds reciprocal pivots of the incomplete factorisation in ICCGsolver; CGsolver only
    ''' zeroes it.
    ''' </summary>
    Dim Db(,) As Double, Dd() As Double, Disp0() As Double, Disp1() As Double, Disp2() As Double
    Dim DispMax(3) As Single, Ek(,) As Double, Eu() As Double
    ''' <summary>
    ''' FLoadVib is the latest excitation row read and FLoadVibI the previous one, used as the start
    ''' of the interpolation. FLoadVibX is the value actually applied and printed.
    ''' </summary>
    Dim FLoadVib(,) As Single, FLoadVibI(,) As Single, FLoadVibX(,) As Single, FLvibMax(3) As Single
    ''' <summary>
    ''' RKmatrix keeps the assembled stiffness in the shared layout. It is copied from Tk before
    ''' constraints and solver scaling change Tk, so every dynamic step can rebuild its matrix from
    ''' it.
    ''' </summary>
    Dim RinvMat(,) As Double, Rld() As Double, RKmatrix() As Single
    ''' <summary>
    ''' TfD is the right-hand side in effective numbering and holds the solution after a solve. TfS
    ''' holds static or prescribed displacements in global numbering and is added to Disp2 for
    ''' stresses and output.
    ''' </summary>
    Dim Sgaus(,) As Double, Spoint(,) As Double, StMax(10) As Single, TfD() As Double, TfS() As Single
    ''' <summary>
    ''' Tk is the working matrix handed to the solvers. They scale it in place, so TKmatSet rebuilds
    ''' it before every dynamic solve.
    ''' </summary>
    Dim Tk() As Double
    ''' <summary>
    ''' Tr maps the 27 Gauss-point stresses to the 20 nodes and is filled by TrSet.
    ''' </summary>
    Dim TDispMax(3) As Single, TFLvibMax(3) As Single, Tp(,) As Double, Tr(20, 27) As Single, TStMax(10) As Single
    Dim Vdirect(,) As Single, Vel0() As Double, Vel1() As Double, Vel2() As Double

    ''' <summary>
    ''' Runs the whole analysis inside the Load event. Show and Refresh make the form visible first,
    ''' and DoEvents calls let it repaint during the long loops. Each stage redraws a status line
    ''' with the elapsed time from TimCal.
    ''' </summary>
    Private Sub FEM3VRCal3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Graph As Graphics = PictureBox1.CreateGraphics
        Dim fontBP As New Font("ＭＳ ゴシック", 9)
        Dim brushBk As Brush = New SolidBrush(Color.Black)
        Dim a, Rtime As String
        Dim i1, ie, nx, kb, kh, j22 As Integer
        Dim jd, i2d, mb, inow, nu, istep As Integer
        Dim kb2, kk, K3, kbr, L1, iconv, ik As Integer
        Dim FL, Esec, FLT, Rren As Single
        Dim RL2, FL2 As Single
        Show()
        Rtime = ""
        TimCal(0, Rtime)
        a = "計算開始   " + Rtime
        Graph.Clear(Color.White)
        Graph.DrawString(a, fontBP, brushBk, 1, 1)

        Label1.Text = "計算実施中！"
        Label2.Text = "しばらくお待ちください。"
        Label3.Text = ""
        Me.Refresh()

        ' InitBase must run first, because Neff, Lcomp, Nbound and the Gauss tables it sets are
        ' used by every later step.
        InitBase() '荷重ORDERの読込と拘束条件のORDER化
        a = "初期設定  "
        TimCal(1, Rtime)
        a += Rtime
        Graph.Clear(Color.White)
        Graph.DrawString(a, fontBP, brushBk, 1, 1)
        ' Mband is reused later by MatReduct, RestCond and the band searches in AccelCalc.
        BandWidth(mb) 'バンド幅の計算
        Mband = mb
        If KindSLoad > 0 Then InitialSet1S() '静荷重ベクトルの計算
        ' FALoadSet closes the form when a coordinate load falls outside the structure; returning
        ' here stops work on a disposed form.
        If IsDisposed Then Exit Sub '座標位置荷重のエラーで閉じたなら
        ' Krowpos gets Neff+1 slots because the end of each row is read from the start of the
        ' next.
        ReDim Krowpos(Neff + 1)
        ReDim Dd(Neff)
        InitialSet2S() '解析要素節点の接続チェック、スタックインデックス考慮後のマトリックス数の計算
        a = "解析要素計算  "
        TimCal(1, Rtime)
        a += Rtime
        Graph.Clear(Color.White)
        Graph.DrawString(a, fontBP, brushBk, 1, 1)

        '一般解析
        kb = 0 : kb2 = 0
        Application.DoEvents()
        inow = 0
        ' The kb argument is passed as istage and stays 0, so ElemMatrix builds stiffness rather
        ' than stresses. kb2 is passed as the cached material number, so D is rebuilt only when
        ' the material changes between consecutive elements. StoreS then scatters the element
        ' matrix into Tk.
        For ie = 1 To Nelem '解析要素別のマトリックス作成
            ElemMatrix(ie, kb, kb2, Esec, Rren)
            StoreS()
            ' The form repaints once every 100 elements.
            If inow < 99 Then
                inow += 1
            Else
                Application.DoEvents()
                inow = 0
            End If
        Next ie
        ' SpringSet adds into Tk and TfD, so it must come after element assembly and before Tk is
        ' copied to RKmatrix.
        If Nspring > 0 Then SpringSet()

        ' RKmatrix keeps the stiffness without constraints or scaling; Tk is about to be changed
        ' by RestCond and the solver.
        For i1 = 1 To NumEff
            RKmatrix(i1) = Tk(i1)
        Next i1
        ' Static loads present. Constraints with zero value were already removed through Lcomp in
        ' InitBase, so here Lcomp is positive only for nonzero prescribed values. Each of those is
        ' imposed with RestCond before the solve.
        If KindSLoad > 0 Then
            For L1 = 1 To Nbound
                ' kk is the global offset of the constrained node, so kk+kbr is the global freedom
                ' of direction kbr.
                j22 = Nrest(L1) : kk = Ndim * (j22 - 1)
                For kbr = 1 To Ndim
                    If Jdirect(L1, kbr) > 0 Then
                        K3 = Lcomp(kk + kbr)
                        If K3 > 0 Then
                            FLT = Vdirect(L1, kbr)
                            RestCond(K3, mb, Neff, FLT)
                        End If
                    End If
                Next kbr
            Next L1

            ' Both solvers overwrite TfD with the solution and scale Tk in place.
            If KindSolver = 0 Then
                CGsolver(mb, Neff, NumEff)
            Else
                ICCGsolver(mb, Neff, NumEff)
            End If

            ' Spreads the static solution to global numbering. A removed freedom has Lcomp 0 and
            ' reads TfD(0), which no routine here writes, so it keeps the zero from ReDim.
            For i1 = 1 To Nall
                TfS(i1) = TfD(Lcomp(i1))
            Next i1

        ElseIf Kboundfree = 0 Then
            ' Without static loads the static displacement is simply the prescribed values, stored
            ' directly by global freedom.
            For L1 = 1 To Nbound
                j22 = Nrest(L1) : kk = Ndim * (j22 - 1)
                For kbr = 1 To Ndim
                    If Jdirect(L1, kbr) > 0 Then
                        FLT = Vdirect(L1, kbr)
                        K3 = kk + kbr : TfS(K3) = FLT
                    End If
                Next kbr
            Next L1
        End If

        Application.DoEvents()
        a = "動解析初期設定  "
        TimCal(1, Rtime)
        a += Rtime
        Graph.Clear(Color.White)
        Graph.DrawString(a, fontBP, brushBk, 1, 1)

        ' Removes the rows of nonzero prescribed displacements from RKmatrix, since their effect
        ' is carried by TfS, and renumbers Lcomp. Everything after this point uses the reduced
        ' numbering.
        InitialSet1() '一般解析のインデックス化
        ' Sets the flags for prescribed accelerations and displacements, and the convergence
        ' exclusions, in the reduced numbering.
        InitialSet2() '動解析要素節点の接続チェック
        ' CmatSet reads RKmatrix, so it must follow the reduction in InitialSet1.
        If KindVEqua > 0 Then CmatSet() 'Ｃマトリックスデータ作成
        MatMaxCalc() '各マトリックスの最大要素を求める
        ' ResFile1U opens SwK; every later result or convergence write goes to it.
        ResFile1U(mb) '結果ファイルのオープンとパラメーター出力

        ' The excitation arrays are sized per excitation point with three directions.
        ReDim FLoadVib(NPvib, 3) : ReDim FLoadVibI(NPvib, 3) : ReDim FLoadVibX(NPvib, 3)
        ' Beta 0.25 gives the constant average acceleration form of the Newmark method used by
        ' AccelCalc, DispCalc and TKmatSet.
        Beta = 0.25
        nx = Norder
        ReDim Accel1(nx) : ReDim Accel2(nx)
        ReDim Disp1(nx) : ReDim Disp2(nx)
        ReDim Vel1(nx) : ReDim Vel2(nx)
        Application.DoEvents()
        a = "動解析開始  "
        TimCal(1, Rtime)
        a += Rtime
        Graph.Clear(Color.White)
        Graph.DrawString(a, fontBP, brushBk, 1, 1)

        iconv = 0 : KVibOff = 0
        ' With prescribed accelerations, the rows to constrain are listed once before stepping.
        If KindLvib = 1 Then AccelPointSet() '加速度点の合計とポインター設定

        ' Time-history branch: one pass of the loop per time step, with a constant DTime.
        If KAnal = 0 Then  '一般応答の場合
            ' Esec is reused as a tolerance of 1% of DTime for snapping the last step onto
            ' TimeMax.
            Esec = 0.01 * DTime
            TimeNew = 0.0
            istep = 0 : nu = 0 : kh = 0
            Do
                Dim date1 As DateTime = Now
                TfVecClear(nx)
                ' At step 0 the first excitation row is read, so that the update just below makes
                ' it the start of the interpolation.
                If istep = 0 Then LoadVibNew(kh, nu) '初期値を設定
                ' Every NstepF steps the current row becomes FLoadVibI and the next row is read.
                ' LoadVibSet interpolates between the two. Example with NstepF 4: steps 0 to 3
                ' move from row 0 toward row 1, and step 4 reads row 2.
                inow = istep Mod NstepF
                If inow = 0 And kh = 0 Then '更新時刻なら、
                    For i2d = 1 To NPvib '現在の加速度を更新前初期値にする
                        For jd = 1 To 3
                            FLoadVibI(i2d, jd) = FLoadVib(i2d, jd)
                        Next jd
                    Next i2d
                    LoadVibNew(kh, nu) '振動外力を更新する
                End If
                ' kh reaches -2 once the data has run out; after that the excitation is no longer
                ' applied.
                If -2 < kh Then LoadVibSet(kh, KindLvib, istep, NstepF) '振動点変数をセット
                ' With force excitation the starting acceleration comes from F = M·a at step 0.
                If istep = 0 AndAlso KindLvib = 0 Then AccelInit() '衝撃荷重なら、初期値を求める
                ' Step 0 only sets the initial state; from step 1 on, the Newmark update runs.
                If 0 < istep Then AccelCalc() : DispCalc() '新しい値を求める

                ' Results are written at step 0 and every Nstep steps. Setting inow to -1 marks
                ' that this step was written.
                inow = istep Mod Nstep
                If istep = 0 Or inow = 0 Then '必要なら
                    StressCalc() '応力を算定
                    RoundTreat(KindTime, NbTime, TimeNew) '計算時刻の四捨五入
                    ResFile2(kh, istep) '結果をファイル出力
                    inow = -1
                End If

                ' At the end time, the final state is written only if this step was not already
                ' written.
                If TimeMax <= TimeNew Then '終了時刻に達しているなら
                    If inow < 0 Then Exit Do
                    RoundTreat(KindTime, NbTime, TimeNew) 'TimeNewを四捨五入
                    ResFile2(kh, istep)
                    Exit Do
                End If

                '時間ステップの途中なら

                a = "ｽﾃｯﾌﾟ" + Str(istep) + " 終了  "
                TimCal(1, Rtime)
                a += Rtime
                Graph.Clear(Color.White)
                Graph.DrawString(a, fontBP, brushBk, 1, 1)
                ProgressBar1.Value = CInt(100 * TimeNew / TimeMax)

                ' The remaining-time estimate is the number of steps left times this step's
                ' duration.
                If 1 < istep Then
                    RL2 = TimeMax / DTime - istep '残りのステップ数
                    Dim date2 As DateTime = Now
                    Rren = TimeLap(date1, date2) '一回の所要時間
                    ReqTime(1, RL2, Rren) '残り時間表示
                End If

                ' Time is recomputed from the step count rather than accumulated, so rounding does
                ' not build up.
                istep += 1 : TimeNew = istep * DTime
                ' Example with TimeMax 1.0 and DTime 0.3: step 4 gives 1.2, which exceeds TimeMax,
                ' so TimeNew becomes 1.0 and the loop ends there.
                If TimeMax < TimeNew + Esec Then TimeNew = TimeMax '終了時刻に達したら
                NewStep(nx) '次のステップへ

                Application.DoEvents()
            Loop
        Else '周波数応答の場合
            ' One period is split into NdivCyc steps. Example: FreqLVib 50 and NdivCyc 20 give
            ' DTime 0.001.
            DTime = 1 / FreqLVib / NdivCyc
            ReDim Accel0(nx) : ReDim Disp0(nx) : ReDim Vel0(nx)
            ' RL2 counts the steps left for the progress bar and remaining time; FL2 is the total.
            RL2 = (NKmax + 1) * NdivCyc
            FL2 = RL2
            TfVecClear(nx)
            ' Sets the excitation at phase 0. With prescribed accelerations it also sets the
            ' matching velocity and displacement.
            LoadVibSet2(KindLvib, 0) '初期値を設定
            If KindLvib = 0 Then AccelInit() '衝撃荷重なら、初期値を求める
            ' The initial state becomes both the start of the step and the start of the cycle.
            For i1 = 1 To nx
                Accel1(i1) = Accel2(i1) : Disp1(i1) = Disp2(i1) : Vel1(i1) = Vel2(i1)
                Accel0(i1) = Accel2(i1) : Disp0(i1) = Disp2(i1) : Vel0(i1) = Vel2(i1)
            Next i1
            ' Each ik pass simulates one full period. The loop leaves early once iconv is above 1.
            For ik = 1 To NKmax + 1
                ' DeltaMax is reset for each cycle; DispCheck raises it step by step.
                DeltaMax = 0.0
                For istep = 1 To NdivCyc
                    Dim date1 As DateTime = Now
                    TfVecClear(nx)
                    LoadVibSet2(KindLvib, istep)
                    AccelCalc() : DispCalc() : DispCheck()
                    ' After convergence (iconv 1), every step of the extra cycle is written.
                    If 0 < iconv Then StressCalc() : ResFile2(0, istep) '初期条件を調整していたら
                    ' The end-of-cycle decision is taken at the last step of each period.
                    If istep = NdivCyc Then
                        If 1 < ik Or 0 < iconv Then '2回目以降の計算かまたは初期条件調整中
                            ' A positive iconv here means this was the extra output cycle: it is
                            ' logged and iconv 2 marks completion.
                            If 0 < iconv Then
                                ConvResult(iconv, ik) : iconv = 2
                            Else
                                ' Esec is reused as the change in peak displacement between two
                                ' consecutive cycles.
                                Esec = System.Math.Abs(DeltaMax - DeltaMaxb)
                                ' If both peaks are zero the response never moved; iconv 3 stops
                                ' the run without writing a summary.
                                If DeltaMax = 0 And Esec = 0 Then
                                    iconv = 3 : Exit For
                                ElseIf 5 < ik And Esec < DeltaMax * EpsCalc Then '収束しているなら
                                    ' Converged when at least six cycles have run and the change
                                    ' is below EpsCalc times the peak. Example: DeltaMax 2.0 and
                                    ' EpsCalc 0.01 need a change under 0.02. A last blended start
                                    ' is then taken, time is reset, the state at angle 0 is
                                    ' written, and the progress count is reset to one cycle plus
                                    ' one.
                                    ConvResult(iconv, ik)
                                    InitAdjust(nx) '初期条件を調整
                                    StressCalc() : TimeNew = 0.0 : ResFile2(0, 0)
                                    iconv = 1 : RL2 = NdivCyc + 1 : FL2 = RL2
                                End If
                            End If
                        End If
                        ' The peak of this cycle becomes the reference for the next comparison.
                        DeltaMaxb = DeltaMax
                        ' Until convergence, InitAdjust pulls each new cycle's start toward the
                        ' previous start.
                        If iconv = 0 Then InitAdjust(nx) '初期条件を調整
                    End If
                    a = "ik=" + Str(ik) + " istep=" + Str(istep) + " 終了  "
                    TimCal(1, Rtime)
                    a += Rtime
                    Graph.Clear(Color.White)
                    Graph.DrawString(a, fontBP, brushBk, 1, 1)

                    ' The progress bar value is the share of counted steps already done.
                    RL2 -= 1 : ProgressBar1.Value = CInt(100 * (FL2 - RL2) / FL2)

                    Dim date2 As DateTime = Now
                    Rren = TimeLap(date1, date2) '一回の所要時間
                    ReqTime(1, RL2, Rren) '残り時間表示
                    ' TimeNew advances only during the output cycle. It stays 0 at the first
                    ' write, which is what makes ResFile2 reset the σmax and σmin trackers.
                    If iconv = 1 Then TimeNew += DTime
                    NewStep(nx) '次のステップへ
                    Application.DoEvents()
                Next istep
                ' After completion (2) or a zero response (3), no further cycles are run.
                If 1 < iconv Then Exit For
            Next ik
        End If

        a = "ｽﾃｯﾌﾟ計算終了   "
        TimCal(1, Rtime) : a += Rtime
        Graph.Clear(Color.White)
        Graph.DrawString(a, fontBP, brushBk, 1, 1)
        ' The summary is skipped when the displacement stayed zero.
        If iconv < 3 Then ResFile3(iconv) 'ファイルへ結果を出力
        ProgressBar1.Value = 100
        TimCal(1, Rtime)
        FL = Int(FreeMemoryGet() / 1000.0)
        a = "END   " + Rtime + "   " + Str(FL) + "MB free"
        ' Closing SwK ends the result file; nothing writes to it after this.
        SwK.WriteLine(a) : SwK.Close()
        Label3.Text = a
        Label1.Text = "計算終了！"
        ' Results count as written for every time history, and for a frequency response only when
        ' the output cycle completed.
        If KAnal = 0 Or iconv = 2 Then
            Label2.Text = "計算結果をファイルへ出力しました。"
            a = "計算が終了しました。"
            a = a + vbCrLf + CalcRes
        Else
            Label2.Text = "計算結果は出力されませんでした。"
            Select Case iconv
                Case 0
                    a = "収束しませんでした！"
                Case 1
                    a = "収束しましたが、計算回数不足です！"
                Case 3
                    a = "変位が0のままです！"
            End Select
        End If
        Me.BringToFront()
        ' In batch mode no message box is shown; Kfinish set to 1 reports completion instead.
        If KindBatch = 0 Then
            MsgBox(a, , "計算確認")
        Else
            Kfinish = 1
        End If
        Graph.Dispose()
        Close()
    End Sub

    ''' <summary>
    ''' Computes one Newmark step for the new accelerations. The excitation forces already in TfD
    ''' are reduced by damping forces on the predicted velocity and by stiffness forces on the
    ''' predicted displacement. The effective matrix M + (DTime/2)·C + Beta·DTime²·K is then solved,
    ''' and the result becomes Accel2 except in rows with prescribed acceleration. DispCalc must
    ''' follow to produce Vel2 and Disp2.
    ''' </summary>
    Private Sub AccelCalc()
        '反復法で加速度を更新する

        Dim i1, ie, t, j41, i3 As Integer
        Dim Tacc As Single
        Dim gh, RT1, rv As Double

        ' Damping forces enter only when KindVEqua is 1; the predicted velocity is Vel1 +
        ' (DTime/2)·Accel1.
        If KindVEqua = 1 Then
            gh = 0.5 * DTime
            For i1 = 1 To Norder
                RT1 = 0.0
                ' Only the lower triangle is stored. A symmetric product for row i1 therefore
                ' takes the row's own entries, up to and including the diagonal, and then looks
                ' for column i1 in the rows below.
                For t = Krowpos(i1) To Krowpos(i1 + 1) - 1
                    j41 = Jcolnum(t)
                    RT1 = RT1 + Cmatb(t) * (Vel1(j41) + gh * Accel1(j41))
                Next t
                ' Only rows within Mband below i1 can hold column i1.
                If i1 < Norder Then
                    For i3 = i1 + 1 To i1 + Mband - 1
                        If i3 > Norder Then Exit For
                        ' The search stops at column i1 or at the first column past it, because
                        ' columns ascend within a row.
                        For t = Krowpos(i3) To Krowpos(i3 + 1)
                            j41 = Jcolnum(t)
                            If j41 = i1 Then '(i3,i1)要素なら
                                RT1 = RT1 + Cmatb(t) * (Vel1(i3) + gh * Accel1(i3))
                                Exit For
                            ElseIf j41 > i1 Then
                                Exit For
                            End If
                        Next t
                    Next i3
                End If
                TfD(i1) = TfD(i1) - RT1
            Next i1
        End If

        ' Predicted displacement is Disp1 + DTime·Vel1 + (0.5-Beta)·DTime²·Accel1; with Beta 0.25
        ' the last factor is 0.25·DTime².
        gh = (0.5 - Beta) * DTime * DTime
        For i1 = 1 To Norder
            RT1 = 0.0
            For t = Krowpos(i1) To Krowpos(i1 + 1) - 1
                j41 = Jcolnum(t)
                rv = Disp1(j41) + DTime * Vel1(j41) + gh * Accel1(j41)
                RT1 = RT1 + RKmatrix(t) * rv
            Next t
            If i1 < Norder Then
                For i3 = i1 + 1 To i1 + Mband - 1
                    If i3 > Norder Then Exit For
                    For t = Krowpos(i3) To Krowpos(i3 + 1)
                        j41 = Jcolnum(t)
                        If j41 = i1 Then '(i3,i1)要素なら
                            rv = Disp1(i3) + DTime * Vel1(i3) + gh * Accel1(i3)
                            RT1 = RT1 + RKmatrix(t) * rv
                            Exit For
                        ElseIf j41 > i1 Then
                            Exit For
                        End If
                    Next t
                Next i3
            End If
            TfD(i1) = TfD(i1) - RT1
        Next i1

        ' Tk has to be rebuilt each step because the previous solve scaled it and RestCond zeroed
        ' entries.
        TKmatSet()

        ' Prescribed accelerations at excited rows are imposed as constraints, unless the
        ' excitation has ended (KVibOff 1).
        If KindLvib = 1 And KVibOff = 0 Then
            For ie = 1 To NLvib
                i1 = KCLvib(ie) : Tacc = Accel2(i1)
                RestCond(i1, Mband, Norder, Tacc)
            Next ie
        End If

        ' Both solvers are called with the full counts Neff and NumEff, and the solution returns
        ' in TfD.
        If KindSolver = 0 Then
            CGsolver(Mband, Neff, NumEff)
        Else
            ICCGsolver(Mband, Neff, NumEff)
        End If

        ' Rows flagged in KAccSet keep the value LoadVibSet placed in Accel2.
        For i1 = 1 To Norder
            If KAccSet(i1) = 0 Then Accel2(i1) = TfD(i1)
        Next i1

    End Sub

    ''' <summary>
    ''' Starting acceleration for force excitation. RMmatrix is indexed by row only (a diagonal
    ''' mass), so a = F/m row by row. The program ends on a mass that is not positive.
    ''' </summary>
    Private Sub AccelInit()
        '質量マトリックスから衝撃荷重の初期加速度を求める

        Dim nx As Integer
        nx = Norder
        Dim RMrev(nx) As Single
        Dim i1 As Integer, n2 As Single

        For i1 = 1 To nx
            n2 = RMmatrix(i1)
            If n2 <= 0 Then
                MsgBox("質量マトリックスが正でありません！", , "データエラー")
                End
            End If
            RMrev(i1) = 1 / n2
        Next i1
        For i1 = 1 To nx
            Accel2(i1) = RMrev(i1) * TfD(i1)
        Next i1

    End Sub

    ''' <summary>
    ''' Collects, in excitation-point order, the effective row of each excited direction that is
    ''' still active; these are the rows AccelCalc constrains. KCLvib is sized NLvib, so NLvib must
    ''' cover the number found here.
    ''' </summary>
    Private Sub AccelPointSet()
        '振動加速度の点数を求める

        Dim kx As Integer, i2d As Integer
        Dim jd As Integer, ie As Integer, keff As Integer

        ReDim KCLvib(NLvib)
        keff = 0

        For i2d = 1 To NPvib
            kx = Ndim * (KPvib(i2d) - 1)
            For jd = 1 To Ndim
                If JLoadVib(i2d, jd) > 0 Then
                    ie = Lcomp(kx + jd)
                    If ie > 0 Then
                        keff += 1 : KCLvib(keff) = ie
                    End If
                End If
            Next jd
        Next i2d

    End Sub

    ''' <summary>
    ''' The half band width in rows is Ndim times one more than the largest node-number gap within
    ''' any element, two-node spring or two-node damper. Springs and dampers whose second node is 0
    ''' do not widen it.
    ''' </summary>
    Private Sub BandWidth(ByRef mb As Integer)
        '節点単位のマトリックスに関するバンド幅を求める

        Dim ie As Integer, i1 As Integer, i2 As Integer, i3 As Integer, j41 As Integer
        Dim kw As Integer, knode As Integer, kdmp2 As Integer
        Dim nd1 As Integer, nd2 As Integer

        ' knode is set only for KindElem 0.
        If KindElem = 0 Then knode = 20
        kdmp2 = 0

        For ie = 1 To Nelem '全要素に関するループ
            For nd1 = 1 To knode - 1  '節点に関するループ
                i1 = NNelem(ie, nd1) '最初の節点番号
                For nd2 = nd1 + 1 To knode
                    j41 = NNelem(ie, nd2)
                    kw = Math.Abs(i1 - j41) 'バンド幅を求める
                    If kdmp2 < kw Then kdmp2 = kw
                Next nd2
            Next nd1
        Next ie

        If Nspring > 0 Then 'ばね要素に関して追加
            For i1 = 1 To Nspring
                i2 = KPspring(i1, 1)
                i3 = KPspring(i1, 2)
                If i3 > 0 Then
                    kw = Math.Abs(i2 - i3)
                    If kdmp2 < kw Then kdmp2 = kw
                End If
            Next i1
        End If

        If Ndamp > 0 Then '減衰要素に関して追加
            For i1 = 1 To Ndamp
                i3 = KPdamp(i1, 2)
                If i3 > 0 Then
                    i2 = KPdamp(i1, 1)
                    kw = Math.Abs(i2 - i3)
                    If kdmp2 < kw Then kdmp2 = kw
                End If
            Next i1
        End If

        ' Example: a largest gap of 7 with Ndim 3 gives mb = 24.
        mb = Ndim * (kdmp2 + 1)

    End Sub

    ''' <summary>
    ''' Fills the 6 by Nvar strain-displacement matrix from the shape-function derivatives Dx, Dy
    ''' and Dz at the current point. Rows 1 to 3 are normal strains and rows 4 to 6 the xy, yz and
    ''' zx shears, with three columns per node in x, y, z order. B is cleared first because only
    ''' these entries are set.
    ''' </summary>
    Private Sub Bmatrix()
        'Ｂマトリックスデータ作成

        Dim j1 As Integer, k41 As Integer, j3 As Integer, knode As Integer

        If KindElem = 0 Then knode = 20

        For j1 = 1 To Nstress
            For j3 = 1 To Nvar
                B(j1, j3) = 0.0
            Next j3
        Next j1

        For k41 = 1 To knode
            j3 = Ndim * (k41 - 1)
            B(1, j3 + 1) = Dx(k41) : B(2, j3 + 2) = Dy(k41) : B(3, j3 + 3) = Dz(k41)
            B(4, j3 + 1) = Dy(k41) : B(4, j3 + 2) = Dx(k41)
            B(5, j3 + 2) = Dz(k41) : B(5, j3 + 3) = Dy(k41)
            B(6, j3 + 1) = Dz(k41) : B(6, j3 + 3) = Dx(k41)
        Next k41

    End Sub

    ''' <summary>
    ''' Integrates over the element with points PosGaus and weights WeightG, numbering the points in
    ''' kp in the order that Sgaus and Tr use. At each point Db = D·B. With istage 0 it adds
    ''' Bᵀ·Db·Dj·weights into Ek; otherwise it computes the stresses Sgaus = Db·Eu from the element
    ''' displacements in Eu. Ek must already be zero, which ElemMatrix ensures.
    ''' </summary>
    Private Sub CoeffMatrix(ByVal ie As Integer, ByVal istage As Integer)
        'ガウス点の剛性マトリックスと応力マトリックスの計算

        Dim nod As Integer, nuz As Integer, j1 As Integer, j2 As Integer
        Dim nu As Integer, i3 As Integer, kp As Integer, ih As Integer, kb As Integer, mu As Integer
        Dim xixj As Single
        Dim xp, yp, zp As Single
        Dim Dj As Double

        kp = 0

        ' The three nested loops run x outermost and z innermost, which fixes the kp numbering.
        For ih = 1 To Ngaus
            xp = PosGaus(ih)
            For kb = 1 To Ngaus
                yp = PosGaus(kb)
                For mu = 1 To Ngaus
                    kp += 1
                    zp = PosGaus(mu)
                    ' ShapeFunc and JacobElem must run before Bmatrix at each point, since Bmatrix
                    ' reads Dx, Dy and Dz, and Dj is used as the volume factor.
                    Call ShapeFunc(1, xp, yp, zp)
                    Call JacobElem(ie, 0, kp, Dj)
                    ' xixj is the Gauss weight of this point scaled by Dj.
                    xixj = Dj * WeightG(ih) * WeightG(kb) * WeightG(mu)
                    Call Bmatrix() '応力ーひずみマトリックスＢを求める
                    For j2 = 1 To Nstress
                        For nuz = 1 To Nvar
                            Db(j2, nuz) = 0.0
                            For nod = 1 To Nstress
                                Db(j2, nuz) = Db(j2, nuz) + D(j2, nod) * B(nod, nuz)
                            Next nod
                        Next nuz
                        ' Stresses use all 20 nodes × Ndim entries of Eu, filled by StressCalc
                        ' before ElemMatrix is called.
                        If 0 < istage Then
                            Sgaus(kp, j2) = 0.0 : i3 = 0
                            For nu = 1 To 20
                                For j1 = 1 To Ndim
                                    i3 = i3 + 1
                                    Sgaus(kp, j2) = Sgaus(kp, j2) + Db(j2, i3) * Eu(i3)
                                Next j1
                            Next nu
                        End If
                    Next j2
                    ' Stiffness is accumulated only in the assembly stage.
                    If 0 = istage Then
                        For nuz = 1 To Nvar
                            For nod = 1 To Nvar
                                For j2 = 1 To Nstress
                                    Ek(nuz, nod) = Ek(nuz, nod) + B(j2, nuz) * Db(j2, nod) * xixj
                                Next j2
                            Next nod
                        Next nuz
                    End If
                Next mu
            Next kb
        Next ih
    End Sub

    ''' <summary>
    ''' Builds the damping matrix in the shared layout. KindDamp 0 uses proportional damping: CoeffM
    ''' times the diagonal mass in each row's diagonal slot, plus CoeffK times every stiffness
    ''' entry. Otherwise the diagonal comes from Cmatrix. Dashpots are then added by DampSet. It
    ''' reads the reduced RKmatrix, so it runs after InitialSet1.
    ''' </summary>
    Private Sub CmatSet()
        'Ｃマトリックスの節点単位のデータ作成

        Dim i1 As Integer, j1 As Integer, K3 As Integer

        ReDim Cmatb(NumEff)

        ' Cmatb was just allocated as zeros, so the diagonal is assigned first and the stiffness
        ' term added after.
        If KindDamp = 0 Then
            For i1 = 1 To Norder
                K3 = Krowpos(i1 + 1) - 1
                ' K3 is the diagonal slot of row i1.
                Cmatb(K3) = CoeffM * RMmatrix(i1)
                For j1 = Krowpos(i1) To Krowpos(i1 + 1) - 1
                    Cmatb(j1) = Cmatb(j1) + CoeffK * RKmatrix(j1)
                Next j1
            Next i1
        Else
            For i1 = 1 To Norder
                K3 = Krowpos(i1 + 1) - 1
                Cmatb(K3) = Cmatrix(i1)
            Next i1
        End If

        ' DampSet adds into Cmatb, so it needs the base matrix in place first.
        If 0 < Ndamp Then DampSet()

    End Sub

    ''' <summary>
    ''' Writes a separator, the cycle count (labelled as converged when iconv is 0), and the
    ''' previous peak, the new peak and their difference.
    ''' </summary>
    Private Sub ConvResult(ByVal iconv As Integer, ByVal ik As Integer)
        '収束時の結果を出力する

        Dim sep, a As String, t1 As Single

        sep = "-------------------------------------------------------"

        t1 = Math.Abs(DeltaMax - DeltaMaxb)
        SwK.WriteLine(sep)

        If iconv = 0 Then
            a = "収束繰返し回数," + Str(ik)
        Else
            a = "繰返し回数," + Str(ik)
        End If
        SwK.WriteLine(a)
        a = "旧変位、新変位、差," + Str(DeltaMaxb) + ","
        a = a + Str(DeltaMax) + "," + Str(t1)
        SwK.WriteLine(a)

    End Sub

    ''' <summary>
    ''' Conjugate gradient on the stored lower triangle with diagonal scaling. Each row and column
    ''' is divided by the square root of its diagonal, so the scaled diagonal is 1. The scaled
    ''' system is solved, and TfD is scaled back by the same factors. Tk is left holding the scaled
    ''' matrix. If no convergence comes within nx iterations, a message is shown and the program
    ''' ends.
    ''' </summary>
    Private Sub CGsolver(ByVal mb As Integer, ByVal nx As Integer, ByVal numef As Integer)
        'ＣＧ法によりソルバー計算

        Dim i1, kw, j2, kx, kend, ik1 As Integer
        Dim nzero, nusr As Integer
        Dim a, Rtime As String
        Dim p1, p2, PAP, PAR, rpp, rn1, rnorm, eps1, eps2 As Double

        Dim Graph As Graphics = PictureBox2.CreateGraphics
        Dim fontBP As New Font("ＭＳ ゴシック", 9)
        Dim brushBk As Brush = New SolidBrush(Color.Black)

        Application.DoEvents()
        Rtime = ""

        ' Dd is only cleared here.
        For i1 = 1 To nx
            Dd(i1) = 0.0
        Next i1

        Dim tkei(nx) As Double

        ' Example: diagonals 4 and 9 give factors 0.5 and 1/3. The off-diagonal entry between
        ' those rows is multiplied by 0.5·(1/3), and both diagonals become 1.
        For i1 = 1 To nx
            kend = Krowpos(i1 + 1) - 1
            tkei(i1) = 1.0 / Math.Sqrt(Tk(kend)) : Tk(kend) = 1.0
        Next i1
        For i1 = 1 To nx
            For kw = Krowpos(i1) To Krowpos(i1 + 1) - 2
                j2 = Jcolnum(kw)
                Tk(kw) = Tk(kw) * tkei(i1) * tkei(j2)
            Next kw
            TfD(i1) = TfD(i1) * tkei(i1)
        Next i1

        nzero = nx
        ' rn1 sets the tolerance at 1e-8 of the initial residual norm.
        rn1 = 0.00000001

        Dim p(nx), rdd(nx), RC(nx), R0(nx) As Double
        rnorm = 0.0

        For i1 = 1 To nx '右辺ベクトル
            RC(i1) = TfD(i1) : rnorm += TfD(i1) * TfD(i1)
            TfD(i1) = 0.0
        Next i1

        ' eps2 is 100 times looser and is accepted only after 100 iterations.
        rnorm = Math.Sqrt(rnorm) : eps1 = rn1 * rnorm : eps2 = 100 * eps1

        For i1 = 1 To nx
            R0(i1) = RC(i1)
        Next i1

        nusr = 0
        Application.DoEvents()

        For ik1 = 1 To nzero
            a = "CGｿﾙﾊﾞｰ  ik=" + Str(ik1) + "  "
            TimCal(1, Rtime)
            a += Rtime
            Graph.Clear(Color.White)
            Graph.DrawString(a, fontBP, brushBk, 1, 1)

            PAP = 0.0 '残さと探索方向の内積を求める
            For i1 = 1 To nx
                PAP = PAP + R0(i1) * RC(i1)
                p(i1) = 0.0
            Next i1

            ' Matrix-vector product from the lower triangle. Each off-diagonal entry contributes
            ' to both its row and its column, and the diagonal is added once.
            For i1 = 1 To nx '探索方向に行列を掛ける
                For kw = Krowpos(i1) To Krowpos(i1 + 1) - 2
                    kx = Jcolnum(kw)
                    p(i1) = p(i1) + Tk(kw) * R0(kx)
                    p(kx) = p(kx) + Tk(kw) * R0(i1)
                Next kw
                p(i1) = p(i1) + Tk(Krowpos(i1 + 1) - 1) * R0(i1)
            Next i1

            PAR = 0.0
            For i1 = 1 To nx
                PAR = PAR + R0(i1) * p(i1)
            Next i1

            ' p1 is the step length along the search direction R0.
            p1 = PAP / PAR

            For i1 = 1 To nx '解と残さの更新
                TfD(i1) = TfD(i1) + p1 * R0(i1)
                RC(i1) = RC(i1) - p1 * p(i1)
            Next i1

            For i1 = 1 To nx
                rdd(i1) = RC(i1)
            Next i1

            Application.DoEvents()

            PAP = 0.0
            PAR = 0.0
            For i1 = 1 To nx
                PAP = PAP + rdd(i1) * p(i1)
                PAR = PAR + R0(i1) * p(i1)
            Next i1

            ' The new direction is the residual plus p2 times the old direction, with p2 chosen to
            ' keep directions conjugate with respect to the matrix.
            p2 = -PAP / PAR : rpp = 0.0 '探索方向の更新
            For i1 = 1 To nx
                R0(i1) = rdd(i1) + p2 * R0(i1)
                rpp = rpp + RC(i1) * RC(i1)
            Next i1
            rpp = Math.Sqrt(rpp)
            ' At least six iterations run before the strict test can end the loop.
            If ik1 > 5 And rpp <= eps1 Then
                nusr = 1 : Exit For
            ElseIf ik1 > 100 And rpp <= eps2 Then
                nusr = 1 : Exit For
            End If
        Next ik1
        ' A solve that does not converge ends the program.
        If nusr = 0 Then
            a = "ソルバー計算が収束しません！"
            MsgBox(a, , "計算エラー")
            End
        End If
        ' Undoes the scaling, giving the unknowns of the original system.
        For i1 = 1 To nx
            TfD(i1) = TfD(i1) * tkei(i1)
        Next i1

        Graph.Dispose() : fontBP.Dispose() : brushBk.Dispose()

    End Sub

    ''' <summary>
    ''' For each dashpot, direction cosines c from node inode to the second node, or to the fixed
    ''' point in DataDamp columns 1 to 3, give the matrix demp·c·cᵀ. It is added to the blocks of
    ''' both nodes and subtracted from the coupling block. Only lower-triangle positions are
    ''' written, and removed freedoms (Lcomp 0) are skipped.
    ''' </summary>
    Private Sub DampSet()
        '減衰定数要素に関してＣマトリックスにデータ追加

        Dim i1, j1, inode, jnode, K3, K4, kx, nu2 As Integer
        Dim cnod(3), cnod2(3), dcos(3) As Single
        Dim demp, crr As Single
        Dim XA(3), XB(3) As Single

        For i1 = 1 To Ndamp '全減衰要素に関してループ
            inode = KPdamp(i1, 1)
            XA(1) = Xdata(inode) : XA(2) = Ydata(inode) : XA(3) = Zdata(inode)
            jnode = KPdamp(i1, 2)
            If 0 < jnode Then
                XB(1) = Xdata(jnode) : XB(2) = Ydata(jnode) : XB(3) = Zdata(jnode)
            Else
                XB(1) = DataDamp(i1, 1) : XB(2) = DataDamp(i1, 2) : XB(3) = DataDamp(i1, 3)
            End If
            ' dcos holds the three direction cosines of the dashpot axis.
            CosCalc2(XA, XB, dcos)

            demp = DataDamp(i1, 4)
            ' cnod receives the effective rows of the first node's x, y and z.
            K4 = Ndim * (inode - 1)
            For j1 = 1 To 3
                cnod(j1) = Lcomp(K4 + j1) '全変数から有効変数位置を検索
            Next j1
            For nu2 = 1 To 3
                K3 = CInt(cnod(nu2))
                If 0 < K3 Then
                    crr = dcos(nu2) * demp
                    ' j1 ≤ nu2 stays inside the lower triangle, since a node's effective rows
                    ' ascend with direction.
                    For j1 = 1 To nu2
                        K4 = CInt(cnod(j1))
                        If 0 < K4 Then
                            StoreIndex(K3, K4, kx)
                            Cmatb(kx) = Cmatb(kx) + crr * dcos(j1)
                        End If
                    Next j1
                End If
            Next nu2
            ' A dashpot tied to a fixed point adds only to the first node's block.
            If 0 < jnode Then '一方が構造外部なら関係なし
                K4 = Ndim * (jnode - 1)
                For j1 = 1 To 3
                    cnod2(j1) = Lcomp(K4 + j1) '全変数から有効変数位置を検索
                Next j1
                '両方の節点とも構造内なら、
                For nu2 = 1 To 3
                    K3 = CInt(cnod2(nu2))
                    If 0 < K3 Then
                        crr = dcos(nu2) * demp
                        For j1 = 1 To nu2
                            K4 = CInt(cnod2(j1))
                            If 0 < K4 Then
                                StoreIndex(K3, K4, kx)
                                Cmatb(kx) = Cmatb(kx) + crr * dcos(j1)
                            End If
                        Next j1
                        For j1 = 1 To 3
                            K4 = CInt(cnod(j1))
                            If 0 < K4 Then
                                ' A coupling entry is stored at (larger row, smaller row), as the
                                ' layout requires.
                                If K3 > K4 Then
                                    StoreIndex(K3, K4, kx)
                                Else
                                    StoreIndex(K4, K3, kx)
                                End If
                                Cmatb(kx) = Cmatb(kx) - crr * dcos(j1)
                            End If
                        Next j1
                    End If
                Next nu2
            End If
        Next i1

    End Sub

    ''' <summary>
    ''' Writes the diagonal mass and the stored stiffness rows, three column/value pairs per line,
    ''' to a file in DirOpen, then halts with Stop.
    ''' </summary>
    Private Sub Debug1()

        Dim rlf1 As Integer, RLF2, j4, Kcnt As Integer, a, c As String

        RLF2 = FreeFile()
        c = DirOpen + "\" + "FEM3VRCal3debug1.dat"
        FileOpen(RLF2, c, OpenMode.Output)
        a = "＜＜質量マトリックスデータ＞＞"
        WriteLine(RLF2, a)

        For rlf1 = 1 To Norder
            a = Str(rlf1) + ",  " + Str(RMmatrix(rlf1))
            PrintLine(RLF2, a)
        Next rlf1

        a = "＜＜剛性マトリックスデータ＞＞"
        WriteLine(RLF2, a)

        For rlf1 = 1 To Norder
            a = "行" + Str(rlf1) : WriteLine(RLF2, a)
            Kcnt = 0
            For j4 = Krowpos(rlf1) To Krowpos(rlf1 + 1) - 1
                a = Str(Jcolnum(j4)) + ",  " + Str(RKmatrix(j4))
                If Kcnt = 0 Then
                    c = a
                Else
                    c = c + ",  " + a
                End If
                If Kcnt = 2 Then
                    PrintLine(RLF2, c) : Kcnt = 0
                Else
                    Kcnt += 1
                End If
            Next j4 : If 0 < Kcnt Then PrintLine(RLF2, c)
        Next rlf1
        FileClose(RLF2) : Stop

    End Sub

    ''' <summary>
    ''' Writes the damping data to a file in DirOpen: stored rows read through the row layout when
    ''' KindDamp is 0, one value per row otherwise. Then halts with Stop.
    ''' </summary>
    Private Sub Debug2()

        Dim rlf1 As Integer, RLF2, j4, Kcnt As Integer, a, c As String

        RLF2 = FreeFile()
        c = DirOpen + "\" + "FEM3VRCal3debug2.dat"
        FileOpen(RLF2, c, OpenMode.Output)
        a = "＜＜減衰マトリックスデータ＞＞"
        WriteLine(RLF2, a)

        Select Case KindDamp
            Case 0

                For rlf1 = 1 To Norder
                    a = "行" + Str(rlf1) : WriteLine(RLF2, a)
                    Kcnt = 0
                    For j4 = Krowpos(rlf1) To Krowpos(rlf1 + 1) - 1
                        a = Str(Jcolnum(j4)) + ",  " + Str(Cmatrix(j4))
                        If Kcnt = 0 Then
                            c = a
                        Else
                            c = c + ",  " + a
                        End If
                        If Kcnt = 2 Then
                            PrintLine(RLF2, c) : Kcnt = 0
                        Else
                            Kcnt += 1
                        End If
                    Next j4 : If 0 < Kcnt Then PrintLine(RLF2, c)
                Next rlf1
            Case 1
                For rlf1 = 1 To Norder
                    a = Str(rlf1) + ",  " + Str(Cmatrix(rlf1))
                    PrintLine(RLF2, a)
                Next rlf1
        End Select
        FileClose(RLF2) : Stop

    End Sub

    ''' <summary>
    ''' Writes, per node, the time and the three displacements, velocities and accelerations, looked
    ''' up through Lcomp, then halts with Stop.
    ''' </summary>
    Private Sub Debug3()

        Dim rlf1 As Integer, RLF2, j1, K3 As Integer, a, c As String

        RLF2 = FreeFile()
        c = DirOpen + "\" + "FEM3VRCal3debug3.dat"
        FileOpen(RLF2, c, OpenMode.Output)
        a = "＜＜動的な変位、速度、加速度のデータ＞＞"
        WriteLine(RLF2, a)
        a = "時間、節点番号、３変位、３速度、３加速度"
        WriteLine(RLF2, a)

        For rlf1 = 1 To Npoint
            a = Str(TimeNew) + ",  " + Str(rlf1)
            Dim K4 As Integer : K4 = Ndim * (rlf1 - 1)
            For j1 = 1 To 3
                K3 = K4 + j1
                a += ",  " + Str(Disp2(Lcomp(K3)))
            Next j1
            For j1 = 1 To 3
                K3 = K4 + j1
                a += ",  " + Str(Vel2(Lcomp(K3)))
            Next j1
            For j1 = 1 To 3
                K3 = K4 + j1
                a += ",  " + Str(Accel2(Lcomp(K3)))
            Next j1
            PrintLine(RLF2, a)
        Next rlf1

        FileClose(RLF2) : Stop

    End Sub

    ''' <summary>
    ''' Writes the right-hand side in global numbering, five number/value pairs per line, then halts
    ''' with Stop.
    ''' </summary>
    Private Sub Debug4()

        Dim rlf1 As Integer, RLF2, K3, kbkb As Integer, a, c As String
        Dim rvalue As Single
        RLF2 = FreeFile()
        c = DirOpen + "\" + "FEM3VRCal3debug4.dat"
        FileOpen(RLF2, c, OpenMode.Output)

        a = "全変数の右辺ベクトル"
        WriteLine(RLF2, a) : WriteLine(RLF2, "変数番号、値")
        kbkb = 0
        For rlf1 = 1 To Nall
            K3 = Lcomp(rlf1) : rvalue = TfD(K3)
            If kbkb = 0 Then
                a = Str(rlf1) + ",  " + Str(rvalue)
            Else
                a = a + ",    " + Str(rlf1) + ",  " + Str(rvalue)
            End If
            kbkb += 1
            If kbkb = 5 Then PrintLine(RLF2, a) : kbkb = 0
        Next rlf1
        If 0 < kbkb Then PrintLine(RLF2, a) : kbkb = 0
        FileClose(RLF2) : Stop
    End Sub

    ''' <summary>
    ''' Newmark update. Rows whose displacement is prescribed (KDispSet) keep the value LoadVibSet2
    ''' put in Disp2.
    ''' </summary>
    Private Sub DispCalc()

        Dim i1 As Integer
        Dim gh, RT1, RT2 As Double

        gh = 0.5 * DTime
        For i1 = 1 To Norder
            ' Velocity uses the trapezoid rule on the old and new accelerations.
            Vel2(i1) = Vel1(i1) + gh * (Accel1(i1) + Accel2(i1))
        Next i1
        gh = (0.5 - Beta) * DTime * DTime
        RT2 = Beta * DTime * DTime

        ' Example with DTime 0.01 and Beta 0.25: both acceleration factors are 2.5e-5, so Disp2 =
        ' Disp1 + 0.01·Vel1 + 2.5e-5·(Accel1 + Accel2).
        For i1 = 1 To Norder
            If KDispSet(i1) = 0 Then
                RT1 = Disp1(i1) + DTime * Vel1(i1)
                Disp2(i1) = RT1 + gh * Accel1(i1) + RT2 * Accel2(i1)
            End If
        Next i1

    End Sub

    ''' <summary>
    ''' Raises DeltaMax to the largest |Disp2| over rows not flagged in KcheckP, so the peak covers
    ''' every step of the cycle.
    ''' </summary>
    Private Sub DispCheck()

        Dim i1 As Integer, EL As Single
        EL = 0.0
        For i1 = 1 To Norder
            If KcheckP(i1) = 0 Then
                Dim RT1 As Single
                RT1 = Math.Abs(Disp2(i1))
                If EL < RT1 Then EL = RT1
            End If
        Next i1
        If EL > DeltaMax Then DeltaMax = EL

    End Sub

    ''' <summary>
    ''' Prepares one element. It rebuilds the isotropic elasticity matrix D when the material number
    ''' differs from kb, clears Ek, copies the node coordinates to XE, YE and ZE, and fills NPrefer
    ''' with the effective row of each element freedom (0 if removed). It then calls CoeffMatrix
    ''' with istage. e and rnu return the modulus and Poisson ratio of a newly read material.
    ''' </summary>
    Private Sub ElemMatrix(ByVal ie As Integer, ByVal istage As Integer, ByRef kb As Integer, ByRef e As Single, ByRef rnu As Single)
        '変数単位の剛性マトリックスと応力マトリックスの初期化
        Dim rx, ry, RL As Single
        Dim j1, latom, kc, K3, j3, knode As Integer
        Dim nu As Integer

        If KindElem = 0 Then knode = 20

        nu = NumMat(ie)
        ' kb is ByRef, so the caller's cache follows the last material built.
        If nu <> kb Then '材料特性のチェック
            For j1 = 1 To Nstress
                For j3 = 1 To Nstress
                    D(j1, j3) = 0.0
                Next j3
            Next j1
            kb = nu
            e = DataMat(nu, 1) : rnu = DataMat(nu, 2)
            Dim ael As Single
            ' Example with E 200000 and ν 0.3: factor 384615, normal diagonal 269231, normal
            ' coupling 115385, shear 76923.
            ael = e / ((1 + rnu) * (1 - 2 * rnu))
            RL = ael * (1 - rnu) : rx = ael * rnu : ry = e / (2 * (1 + rnu))

            D(1, 1) = RL : D(2, 2) = RL : D(3, 3) = RL
            D(1, 2) = rx : D(1, 3) = rx : D(2, 1) = rx : D(2, 3) = rx : D(3, 1) = rx
            D(3, 2) = rx
            D(4, 4) = ry : D(5, 5) = ry : D(6, 6) = ry
        End If

        ' Ek is cleared for every element, because CoeffMatrix only adds to it.
        For j1 = 1 To Nvar
            For j3 = 1 To Nvar
                Ek(j1, j3) = 0.0
            Next j3
        Next j1
        kc = 0
        ' NPrefer follows the same node-major, three-per-node order as the columns of B.
        For latom = 1 To knode
            K3 = NNelem(ie, latom)
            XE(latom) = Xdata(K3) : YE(latom) = Ydata(K3) : ZE(latom) = Zdata(K3)
            j3 = Ndim * (K3 - 1)
            For j1 = 1 To Ndim
                kc += 1 : j3 += 1 : NPrefer(kc) = Lcomp(j3)
            Next j1
        Next latom

        ' Only KindElem 0 has an element routine here.
        If KindElem = 0 Then CoeffMatrix(ie, istage) 'ガウス点の剛性マトリックスと応力マトリックスの計算
    End Sub

    ''' <summary>
    ''' Regula falsi for a root of the monic cubic, between xleft and xright. Each pass replaces the
    ''' endpoint whose value has the same sign as the new point's value. It stops when |value| falls
    ''' below 1e-6 of |value at the starting guess|, or after 100 passes.
    ''' </summary>
    Private Sub EquaCalc(ByVal cbuf() As Single, ByRef xanswer As Single, ByVal xleft As Single, ByVal xright As Single)
        '3次方程式の解をはさみうち法により求める

        Dim EPS As Single, p1, pl, pr, c1 As Single
        Dim ilp, ilpm As Integer

        p1 = EquaValue(cbuf, xanswer)
        ' If the starting guess is already an exact root, EPS is 0, and only the 100-pass limit
        ' can end the loop.
        EPS = Math.Abs(p1) * 0.000001 'EPS：εの数値（収束判定値）
        ilpm = 100 : ilp = 0

        Do
            pl = EquaValue(cbuf, xleft)
            pr = EquaValue(cbuf, xright)
            c1 = pr - pl
            ' Equal end values would divide by zero, so xleft is returned instead.
            If c1 = 0.0 Then '0除算の防止
                xanswer = xleft : Exit Sub
            Else
                xanswer = (xleft * pr - xright * pl) / c1
                p1 = EquaValue(cbuf, xanswer)
            End If
            ' The interval is kept around the sign change.
            If p1 * pr > 0.0 Then
                xright = xanswer
            Else
                xleft = xanswer
            End If
            ilp += 1
        Loop Until Math.Abs(p1) < EPS Or ilp = ilpm

    End Sub

    ''' <summary>
    ''' Evaluates x³ + cbuf(2)·x² + cbuf(1)·x + cbuf(0).
    ''' </summary>
    Private Function EquaValue(ByVal cbuf() As Single, ByVal xb As Single) As Single
        '3次方程式の関数算定

        EquaValue = CSng(xb ^ 3 + cbuf(2) * xb * xb + cbuf(1) * xb + cbuf(0))
    End Function

    ''' <summary>
    ''' Applies loads given at coordinates. ElemFA returns the element containing the point (ie 0 if
    ''' none) and leaves the shape values there in Shape. Each force component is spread over that
    ''' element's nodes by those values and added into TfD. If the point lies outside the structure,
    ''' a message is shown and the form is closed.
    ''' </summary>
    Private Sub FALoadSet()
        '座標位置荷重をベクトルにセット

        Dim j2, j3, je, jd, K3, ie, kd As Integer, rx, ry, rz As Single
        Dim xi, yi, zi As Single

        ReDim KdrawElem(Nelem)
        Dim knode As Integer
        If KindElem = 0 Then knode = 20

        AxisCheck(1, Nelem, Rlenmax, AxisMax, AxisMin, Xdata, Ydata, _
                    Zdata)
        ' EpsL is 1e-5 of Rlenmax from AxisCheck. EpsL, CInc and CRed are set before the point
        ' search.
        EpsL = Rlenmax * 0.00001 : CInc = 3.0 : CRed = 0.2
        For jd = 1 To NforceA
            rx = XFA(jd) : ry = YFA(jd) : rz = ZFA(jd)
            ' ElemFA sets ie and the local coordinates xi, yi, zi for the point rx, ry, rz.
            ElemFA(ie, xi, yi, zi, rx, ry, rz)
            If ie = 0 Then
                MsgBox("座標位置荷重の座標が構造外にあります！", , "データエラー")
                Close()
                Exit Sub
            End If
            ' Removed freedoms (Lcomp 0) receive no load.
            For j2 = 1 To knode
                kd = NNelem(ie, j2)
                K3 = Ndim * (kd - 1)
                For j3 = 1 To Ndim
                    je = K3 + j3
                    If 0 < Lcomp(je) Then
                        TfD(Lcomp(je)) = TfD(Lcomp(je)) + Shape(j2) * ForceA(jd, j3)
                    End If
                Next j3
            Next j2
        Next jd

    End Sub

    ''' <summary>
    ''' Writes concentrated nodal forces into TfD. It assigns rather than adds, so InitialSet1S
    ''' calls it before the other loads add theirs, and a later force on the same freedom replaces
    ''' an earlier one.
    ''' </summary>
    Private Sub FLoadSet()
        'ＯＲＤＥＲ化した荷重データをベクトルにＳＥＴする

        Dim K4, nc, i3, kx As Integer

        For nc = 1 To Nforce
            kx = KPforce(nc)
            K4 = Ndim * (kx - 1)
            For i3 = 1 To Ndim
                K4 += 1
                ' K4 advances through the node's x, y, z global freedoms.
                If Lcomp(K4) > 0 Then TfD(Lcomp(K4)) = Force(nc, i3)
            Next i3
        Next nc
    End Sub

    ''' <summary>
    ''' Integrates element by element over the Gauss points, with rx = DataMat column 3 × Dj ×
    ''' weights. For gravity, each node's share is Σ rx·N², scaled so the shares add up to Σ rx,
    ''' then multiplied by GravMulti per direction. For rotation, rx/AccGrav × N × ω² × a point
    ''' coordinate is added to the two directions normal to axis KindRevF.
    ''' </summary>
    Private Sub GLoadSet()
        '重力荷重と回転による慣性力をベクトルにセット

        Dim gh(20) As Double
        Dim j1, j21, i, k, k3, Kwrk, K1, K2, Kseg, jh As Integer
        Dim nd, j41, i4, Ieff, knode As Integer
        Dim RRdata3, RRdata2 As Integer
        Dim rx, ry, FT2, RL2, FL2, G, Dj, wgt, ak, ktk As Double
        Dim xet, yet, zet As Double
        Dim syg, dsum1, dsum2 As Double

        If KindElem = 0 Then knode = 20
        If KindRevF > 0 Then '回転による慣性力を求める準備
            ' 6.283185 is 2π, so ak is the angular speed for RevPS revolutions per second and G is
            ' its square.
            Ieff = 1 : ak = 6.283185F * RevPS : G = ak * ak
        End If

        Kwrk = 0 '重力加速度あるいは回転による慣性力を求める
        For nd = 1 To Nelem
            i4 = NumMat(nd)
            ' syg is read from column 3 of the element's material data.
            If Not i4 = Kwrk Then '材料特性のチェック
                syg = DataMat(i4, 3) : i4 = Kwrk
            End If
            For j1 = 1 To knode
                gh(j1) = 0.0
                K1 = NNelem(nd, j1)
                XE(j1) = Xdata(K1) : YE(j1) = Ydata(K1) : ZE(j1) = Zdata(K1)
            Next j1

            dsum2 = 0.0 : dsum1 = 0.0
            If KindElem = 0 Then '重力による荷重を求める
                j41 = 0
                For j21 = 1 To Ngaus
                    xet = PosGaus(j21)
                    For i = 1 To Ngaus
                        yet = PosGaus(i)
                        For k = 1 To Ngaus
                            j41 += 1 : zet = PosGaus(k)
                            Call ShapeFunc(1, xet, yet, zet)
                            Call JacobElem(nd, Ieff, j41, Dj)
                            wgt = Dj * WeightG(j21) * WeightG(i) * WeightG(k)
                            ' rx is the integration weight of this point times syg.
                            rx = syg * wgt
                            If 0 < KindGrav Then '重力荷重なら
                                dsum2 += rx
                                k3 = 1
                                Do
                                    ' dsum1 collects Σ rx·N² over all nodes and points, the total
                                    ' that the scaling below compares against.
                                    ry = rx * Shape(k3) * Shape(k3)
                                    dsum1 += ry : gh(k3) = gh(k3) + ry : k3 += 1
                                Loop Until k3 > 20
                            End If
                            If 0 < KindRevF Then '回転荷重なら
                                ' Axis 1 loads y and z with the point's y and z values from YG and
                                ' ZG, axis 2 loads z and x, and axis 3 loads x and y.
                                FT2 = rx / AccGrav
                                Select Case KindRevF
                                    Case 1
                                        RRdata2 = 2 : RRdata3 = 3 : RL2 = YG(j41) : FL2 = ZG(j41)
                                    Case 2
                                        RRdata2 = 3 : RRdata3 = 1 : RL2 = ZG(j41) : FL2 = XG(j41)
                                    Case 3
                                        RRdata2 = 1 : RRdata3 = 2 : RL2 = XG(j41) : FL2 = YG(j41)
                                End Select
                                k3 = 1
                                Do
                                    ry = FT2 * Shape(k3)
                                    K1 = NNelem(nd, k3)
                                    Kseg = Ndim * (K1 - 1)
                                    jh = Kseg + RRdata2
                                    If Lcomp(jh) > 0 Then TfD(Lcomp(jh)) = TfD(Lcomp(jh)) + ry * G * RL2
                                    jh = Kseg + RRdata3
                                    If Lcomp(jh) > 0 Then TfD(Lcomp(jh)) = TfD(Lcomp(jh)) + ry * G * FL2
                                    k3 += 1
                                Loop Until k3 > 20
                            End If
                        Next k
                    Next i
                Next j21
            End If
            ' Example: if the N² shares add up to 0.8 of the total weight, ktk is 1.25 and every
            ' nodal share is scaled by it.
            If 0 < KindGrav And 0.0 <> dsum1 Then '重力荷重でかつ逆算したい場合
                ktk = dsum2 / dsum1
                For k3 = 1 To knode
                    rx = gh(k3) * ktk
                    K1 = NNelem(nd, k3)
                    Kseg = Ndim * (K1 - 1)
                    For K2 = 1 To 3
                        Kseg += 1
                        ry = rx * GravMulti(K2)
                        If Lcomp(Kseg) > 0 Then TfD(Lcomp(Kseg)) = TfD(Lcomp(Kseg)) + ry
                    Next K2
                Next k3
            End If
        Next nd

    End Sub

    ''' <summary>
    ''' For each loaded face (element KPsurf column 1, face KPsurf column 2), SurfaceCond gives the
    ''' fixed local axis ndir, the 8 face nodes in surfp and the fixed local coordinate in PhG.
    ''' SurfaceVector then gives Vec2, the direction the pressure acts along. A Gauss rule over the
    ''' face's two free local axes spreads Pnorm over the 8 face nodes by their shape values and the
    ''' area factor, subtracting along Vec2.
    ''' </summary>
    Private Sub HLoadSet()
        '荷重要素面の分布荷重をベクトルにセット

        Dim j1, j2, i2, i3, i4, i5, L4, kd, k1, K2, jc, Kcase, J4, ndir, ndir2, ndir3, NS As Integer
        Dim knode, surfp(8) As Integer
        Dim PhG(3), Vec2(3), Vec3(3), Vec4(3), Vec5(3) As Single
        Dim FT2, dsum, Esec, e1, e2, e3 As Double
        ' NS is the number of face nodes, Kcase the element nodes, and knode the divisor for the
        ' average of four points.
        If KindElem = 0 Then NS = 8 : Kcase = 20 : knode = 4

        For i2 = 1 To Nsurf '全負荷要素面に関して繰り返し
            i3 = KPsurf(i2, 1)
            i4 = KPsurf(i2, 2)
            ' SurfaceCond fills ndir, surfp and the fixed entry of PhG for this face.
            If KindElem = 0 Then SurfaceCond(i4, ndir, surfp, PhG)

            For i5 = 1 To Kcase '要素節点座標の設定
                kd = NNelem(i3, i5)
                XE(i5) = Xdata(kd) : YE(i5) = Ydata(kd) : ZE(i5) = Zdata(kd)
            Next i5

            e1 = 0.0 : e2 = 0.0 : e3 = 0.0
            ' surfp(2), (4), (6) and (8) are averaged into the first entries of Vec3, Vec4 and
            ' Vec5; the second and fourth also supply the other two points.
            For i5 = 2 To NS Step 2 '４節点の座標を面ベクトルに変更
                i4 = surfp(i5) : kd = NNelem(i3, i4)
                e1 = e1 + Xdata(kd)
                e2 = e2 + Ydata(kd)
                e3 = e3 + Zdata(kd)
                Select Case i5
                    Case 2
                        Vec3(2) = Xdata(kd) : Vec4(2) = Ydata(kd) : Vec5(2) = Zdata(kd)
                    Case 4
                        Vec3(3) = Xdata(kd) : Vec4(3) = Ydata(kd) : Vec5(3) = Zdata(kd)
                End Select
            Next i5
            Vec3(1) = e1 / knode : Vec4(1) = e2 / knode
            Vec5(1) = e3 / knode
            ' SurfaceVector turns the three points held in Vec3, Vec4 and Vec5 into Vec2.
            SurfaceVector(Vec2, Vec3, Vec4, Vec5)
            If KindElem = 0 Then
                ' i5 and ndir2 are the two free local axes that are integrated over; ndir3 selects
                ' the RinvJ column used for the area factor.
                Select Case ndir
                    Case 1
                        i5 = 1 : ndir2 = 2 : ndir3 = 3 '面ベクトル幅に関する次元
                    Case 2
                        i5 = 1 : ndir2 = 3 : ndir3 = 2
                    Case 3
                        i5 = 2 : ndir2 = 3 : ndir3 = 1
                End Select
                L4 = 0 '荷重面の二次元積分（ガウス積分）
                For j1 = 1 To Ngaus '1次元目積分方向
                    PhG(i5) = PosGaus(j1)
                    For J4 = 1 To Ngaus '2次元目
                        PhG(ndir2) = PosGaus(J4) '2次元目座標を三次元全体ベクトルにセット
                        L4 += 1 : Call ShapeFunc(1, PhG(1), PhG(2), PhG(3)) '形状関数計算
                        Call JacobElem2(i3, L4, Esec, surfp) '全体座標と局所座標の関係マトリックス求める
                        dsum = 0.0
                        ' The area factor is the length of column ndir3 of RinvJ, times both Gauss
                        ' weights.
                        For j2 = 1 To 3  'J行列から面積要素を求める
                            FT2 = RinvJ(j2, ndir3)
                            dsum += FT2 * FT2
                        Next j2
                        dsum = Math.Sqrt(dsum) * WeightG(j1) * WeightG(J4)
                        For j2 = 1 To 8  '面の各節点に荷重を配分する
                            k1 = surfp(j2)
                            K2 = NNelem(i3, k1)
                            ' Each face node takes Pnorm × its shape value × the area factor.
                            FT2 = Pnorm(i2) * Shape(k1) * dsum
                            i4 = Ndim * (K2 - 1)
                            For jc = 1 To 3 '各荷重成分
                                i4 = i4 + 1
                                If 0 < Lcomp(i4) Then TfD(Lcomp(i4)) = TfD(Lcomp(i4)) - FT2 * Vec2(jc)
                            Next jc
                        Next j2
                    Next J4
                Next j1

            End If
        Next i2

    End Sub

    ''' <summary>
    ''' Preconditioned conjugate gradient. The scaling is the same as in CGsolver. An incomplete
    ''' LDLᵀ factor is computed on the existing sparsity pattern, with off-diagonals in Rld, pivots
    ''' in Rld's diagonal slots and their reciprocals in Dd. It runs at most nx/3 iterations; if
    ''' these do not converge, it shows a message and ends the program.
    ''' </summary>
    Private Sub ICCGsolver(ByVal mb As Integer, ByVal nx As Integer, ByVal nzeff As Integer)
        'ＩＣＣＧ法によりソルバー計算

        Dim locsol, i1, ie, kw, kcnt, j2, kx, kend, ik1, ik, nsu As Integer
        Dim k1, ji, nzero, nloop As Integer
        Dim a, Rtime As String
        Dim alpha, beeta, pap, par, rsum, lj, rpp, rn1, rnorm, eps1, eps2 As Double

        Dim Graph As Graphics = PictureBox1.CreateGraphics
        Dim fontBP As New Font("ＭＳ ゴシック", 9)
        Dim brushBk As Brush = New SolidBrush(Color.Black)

        Rtime = ""

        For i1 = 1 To nx : Dd(i1) = 0.0 : Next i1
        For i1 = 1 To nzeff : Rld(i1) = 0.0 : Next i1

        ' Dividing each row and column by √diagonal makes the scaled diagonal 1.
        Dim tkei(nx) As Double '境界条件を考慮
        For i1 = 1 To nx
            kend = Krowpos(i1 + 1) - 1
            tkei(i1) = 1.0 / Math.Sqrt(Tk(kend)) : Tk(kend) = 1.0
        Next i1
        For i1 = 1 To nx
            For kw = Krowpos(i1) To Krowpos(i1 + 1) - 2
                j2 = Jcolnum(kw) : Tk(kw) = Tk(kw) * tkei(i1) * tkei(j2)
            Next kw : TfD(i1) = TfD(i1) * tkei(i1)
        Next i1

        'Ｋマトリックスを不完全コレスキー分解する
        '不完全コレスキー分解により、Ｋ＝Ｌ・Ｄ・ＬＴとする
        'Ｋマトリックスは圧縮した行列（有効マトリックスのみに縮小する）である
        a = "不完全ｺﾚｽｷｰ分解  "
        TimCal(1, Rtime)
        a += Rtime
        Graph.Clear(Color.White)
        Graph.DrawString(a, fontBP, brushBk, 1, 1)
        Application.DoEvents()

        ' locsol counts rows between repaints.
        locsol = 0
        For i1 = 1 To nx

            rsum = 0.0
            For kw = Krowpos(i1) To Krowpos(i1 + 1) - 2
                lj = Rld(kw) : rsum = rsum + Dd(Jcolnum(kw)) * lj * lj '行列の変換
            Next kw
            kw = Krowpos(i1 + 1) - 1
            ' The pivot is the diagonal minus Σ Dd·L² over the row's stored off-diagonals.
            Rld(kw) = Tk(kw) - rsum

            ' A zero pivot ends the program.
            If Rld(kw) = 0.0 Then
                a = "ソルバー計算で0割算が生じました！"
                MsgBox(a, , "計算エラー")
                End
            Else
                Dd(i1) = 1.0 / Rld(kw) '行列Ｄの要素を求める
            End If
            ' Only rows within the band below i1 can hold column i1; near the end, the count is
            ' cut to the rows that remain.
            kcnt = mb - 1
            j2 = i1 + kcnt
            If nx < j2 Then kcnt = nx - i1
            For kx = 1 To kcnt 'Ｌの非ゼロ要素を求める
                j2 = i1 + kx
                StoreIndex(j2, i1, nsu) '対象となる非ゼロのインデックスを求める
                ' No fill-in is created: only existing, nonzero positions get a factor entry.
                If 0 < nsu And Not Tk(nsu) = 0.0 Then
                    ji = Krowpos(j2)
                    rsum = 0.0
                    ' Walks the two ascending column lists of rows i1 and j2 together, summing
                    ' Dd·L·L over the columns they share; ji keeps the place in row j2.
                    For kw = Krowpos(i1) To Krowpos(i1 + 1) - 2
                        k1 = Jcolnum(kw)
                        For ik = ji To Krowpos(j2 + 1) - 2
                            ie = Jcolnum(ik)
                            If k1 = ie Then
                                rsum = rsum + Dd(k1) * Rld(kw) * Rld(ik) : ji = ik + 1 : Exit For
                            ElseIf ie > k1 Then
                                Exit For
                            End If
                        Next ik
                    Next kw : Rld(nsu) = Tk(nsu) - rsum '行列の変換
                End If
            Next kx
            If locsol < 999 Then '1000行に一度画面を更新
                locsol += 1
            Else
                Application.DoEvents()
                locsol = 0
            End If
        Next i1
        ' Example: nx 3000 allows up to 1000 iterations.
        nloop = CInt(nx / 3) : rn1 = 0.00000001
        Dim p(nx), rd(nx), R(nx), z(nx) As Double
        rnorm = 0.0
        For i1 = 1 To nx '右辺ベクトル
            R(i1) = TfD(i1) : rnorm += TfD(i1) * TfD(i1) : TfD(i1) = 0.0
        Next i1
        rnorm = Math.Sqrt(rnorm) : eps1 = rn1 * rnorm : eps2 = 100 * eps1
        ' z starts as the preconditioned residual and then serves as the search direction.
        PreVecCalc(nx, R, z) '前処理付き残さベクトル

        nzero = 0
        Application.DoEvents()
        For ik1 = 1 To nloop
            a = "ICCGｿﾙﾊﾞｰ  ik=" + Str(ik1) + "  "
            TimCal(1, Rtime)
            a += Rtime
            Graph.Clear(Color.White)
            Graph.DrawString(a, fontBP, brushBk, 1, 1)
            pap = 0.0 '残さと探索方向の内積を求める
            For i1 = 1 To nx : pap = pap + z(i1) * R(i1) : p(i1) = 0.0 : Next i1
            For i1 = 1 To nx '探索方向に行列を掛ける
                For kw = Krowpos(i1) To Krowpos(i1 + 1) - 2
                    kx = Jcolnum(kw) : p(i1) = p(i1) + Tk(kw) * z(kx)
                    p(kx) = p(kx) + Tk(kw) * z(i1)
                Next kw : p(i1) = p(i1) + Tk(Krowpos(i1 + 1) - 1) * z(i1)
            Next i1
            par = 0.0
            For i1 = 1 To nx : par = par + z(i1) * p(i1) : Next i1
            alpha = pap / par
            For i1 = 1 To nx '残さ、解更新
                TfD(i1) = TfD(i1) + alpha * z(i1) : R(i1) = R(i1) - alpha * p(i1)
            Next i1
            '前処理後の残さベクトルを求める
            '[ＬＤＬＴ]Ｚk＝Ｒk
            PreVecCalc(nx, R, rd)
            Application.DoEvents()
            pap = 0.0 : par = 0.0
            For i1 = 1 To nx
                pap = pap + rd(i1) * p(i1) : par = par + z(i1) * p(i1)
            Next i1
            beeta = -pap / par : rpp = 0.0 '探索方向の更新
            For i1 = 1 To nx
                z(i1) = rd(i1) + beeta * z(i1) : rpp = rpp + R(i1) * R(i1)
            Next i1
            rpp = Math.Sqrt(rpp)
            ' The convergence test is the same as in CGsolver: 1e-8 of the initial norm after five
            ' iterations, or 1e-6 after 100.
            If ik1 > 5 And rpp <= eps1 Then
                nzero = 1 : Exit For
            ElseIf ik1 > 100 And rpp <= eps2 Then
                nzero = 1 : Exit For
            End If
        Next ik1
        ' The message points the user to the other solver option.
        If nzero = 0 Then
            a = "ソルバー計算が収束しません！" : a += vbCrLf
            a += "バンドマトリックス法で再計算してください。"
            MsgBox(a, , "計算エラー")
            End
        End If
        ' Undoes the diagonal scaling of the unknowns.
        For i1 = 1 To nx : TfD(i1) = TfD(i1) * tkei(i1) : Next i1 '条件を元に戻す
        Graph.Dispose() : fontBP.Dispose() : brushBk.Dispose()

    End Sub

    ''' <summary>
    ''' Blends the state at the end of a cycle with the state at its start: 70% start and 30% end.
    ''' Example: start 1.0 and end 2.0 give 1.3. Rows with prescribed acceleration keep their
    ''' excitation values. The result is stored as the start of the next cycle.
    ''' </summary>
    Private Sub InitAdjust(ByVal nx As Integer)
        '本再計算に際して、初期条件の調整を行う

        Dim i As Integer
        Dim RB, c1 As Single

        ' RB is the weight of the previous start and c1 the weight of the new end.
        RB = 0.7 : c1 = 1 - RB
        For i = 1 To nx
            If KAccSet(i) = 0 Then
                Accel2(i) = RB * Accel0(i) + c1 * Accel2(i)
                Disp2(i) = RB * Disp0(i) + c1 * Disp2(i)
                Vel2(i) = RB * Vel0(i) + c1 * Vel2(i)
            End If
            Accel0(i) = Accel2(i) : Disp0(i) = Disp2(i)
            Vel0(i) = Vel2(i)
        Next i

    End Sub

    ''' <summary>
    ''' Merges node constraints and face constraints (8 nodes per face from SurfaceSet) into one
    ''' list with one entry per node, sorted by node number. It builds Lcomp, dropping only freedoms
    ''' fixed at zero, and numbers the rest 1 to Neff. It also allocates the element work arrays and
    ''' sets the 3-point Gauss rule.
    ''' </summary>
    Private Sub InitBase()
        '動解析用の初期条件の作成

        Dim kb, kb2, nuz, j3, j1, j2, K3, L1 As Integer, idw As Integer
        Dim L2 As Integer
        Dim kd2(), kd3(,), kd4() As Integer, nd4 As Integer, phz(,) As Single

        ' Nvar is 20 nodes × 3 directions; idw is the node count of one face.
        If KindElem = 0 Then Nvar = 60 : idw = 8
        Nstress = 6 : Nall = Ndim * Npoint
        ReDim NPrefer(Nvar)
        ReDim Ek(Nvar, Nvar) : ReDim B(Nstress, Nvar) : ReDim D(Nstress, Nstress)
        ReDim Db(Nstress, Nvar) : ReDim Nw(Npoint) : ReDim Eu(Nvar) : ReDim Sgaus(27, Nstress)
        ReDim Spoint(20, Nstress) : ReDim Tp(Npoint, Nstress) : ReDim TfS(Nall)
        ' kb is the largest possible number of entries before duplicates are merged.
        kb = NboundP : If 0 < NboundS Then kb += idw * NboundS
        If 0 < kb Then
            ReDim kd2(kb) : ReDim kd3(kb, Ndim) : ReDim phz(kb, Ndim)
            nd4 = 0 '節点単位の境界条件をセット
            If NboundP > 0 Then '節点境界に関して
                For j3 = 1 To NboundP
                    nd4 += 1 : kd2(nd4) = NrestP(j3)
                    For j1 = 1 To Ndim
                        kd3(nd4, j1) = JdirectP(j3, j1) : phz(nd4, j1) = VdirectP(j3, j1)
                    Next j1
                Next j3
            End If
            If NboundS > 0 Then '面境界条件に関して
                ReDim kd4(8)
                For j3 = 1 To NboundS
                    kb2 = KBsurf(j3, 1) : nuz = KBsurf(j3, 2)
                    If KindElem = 0 Then SurfaceSet(kb2, nuz, kd4)
                    For j2 = 1 To idw
                        nd4 += 1 : kd2(nd4) = kd4(j2)
                        For j1 = 1 To Ndim
                            kd3(nd4, j1) = JdirectS(j3, j1) : phz(nd4, j1) = VdirectS(j3, j1)
                        Next j1
                    Next j2
                Next j3
            End If
            ' For the same node listed twice, each direction constrained in the later entry is
            ' taken over when the earlier entry leaves it free, or when the later value is larger;
            ' the later entry is then dropped. Example: x fixed at 0 by a point and at 0.2 by a
            ' face keeps 0.2.
            For j3 = 1 To kb '点、面ともに重複がないようにする
                For j2 = j3 + 1 To kb
                    If kd2(j3) = kd2(j2) Then
                        For j1 = 1 To Ndim
                            If 0 < kd3(j2, j1) Then
                                K3 = 0
                                If kd3(j3, j1) = 0 Then
                                    K3 = 1
                                ElseIf phz(j2, j1) > phz(j3, j1) Then
                                    K3 = 1
                                End If
                                If K3 > 0 Then kd3(j3, j1) = 1 : phz(j3, j1) = phz(j2, j1)
                            End If
                        Next j1
                        kd2(j2) = 0
                    End If
                Next j2
            Next j3
            ' Only entries that survived the merge are counted.
            Nbound = 0 '境界条件数を求める
            For j3 = 1 To kb
                If 0 < kd2(j3) Then Nbound += 1
            Next j3
            ReDim Nrest(Nbound) : ReDim Jdirect(Nbound, Ndim) : ReDim Vdirect(Nbound, Ndim)
            ' Selection by smallest remaining node number; the chosen entry is cleared so the next
            ' pass finds the next one.
            For L1 = 1 To Nbound     '節点番号順に並べる
                L2 = 0
                For j2 = 1 To kb
                    If 0 < kd2(j2) Then
                        If L2 = 0 Then
                            nd4 = j2 : L2 = 1
                        ElseIf kd2(j2) < kd2(nd4) Then
                            nd4 = j2
                        End If
                    End If
                Next j2
                Nrest(L1) = kd2(nd4)
                For j1 = 1 To Ndim
                    Jdirect(L1, j1) = kd3(nd4, j1) : Vdirect(L1, j1) = phz(nd4, j1)
                Next j1
                kd2(nd4) = 0
            Next L1
        End If
        ' Every freedom starts as active.
        ReDim Lcomp(Nall)
        For j3 = 1 To Nall '有効データをコンパイルするため
            Lcomp(j3) = 1
        Next j3
        If 0 < Nbound Then
            For L1 = 1 To Nbound
                nd4 = Ndim * (Nrest(L1) - 1)
                For j2 = 1 To Ndim
                    ' Only zero-valued constraints are removed here. Nonzero ones stay, so the
                    ' static solve can impose them with RestCond; InitialSet1 removes them later
                    ' for the dynamic part.
                    If 0 < Jdirect(L1, j2) AndAlso Vdirect(L1, j2) = 0.0 Then Lcomp(nd4 + j2) = 0
                Next j2
            Next L1
        End If

        ' Example with Ndim 3 and node 1 fixed in x at zero: Lcomp becomes 0, 1, 2, 3 and so on.
        Neff = 0
        For j3 = 1 To Nall
            If 0 < Lcomp(j3) Then
                Neff += 1 : Lcomp(j3) = Neff
            End If
        Next j3

        ReDim TfD(Neff)
        If KindElem = 0 Then TrSet(Tr)
        If KAnal = 0 Then RoundPrep2(KindTime, NbTime, DTime) '時間四捨五入準備
        ' The standard 3-point Gauss–Legendre rule: points ±√0.6 and 0, weights 5/9 and 8/9.
        PosGaus(3) = 0.7745967 : PosGaus(1) = -PosGaus(3) : PosGaus(2) = 0.0
        WeightG(1) = 0.5555556 : WeightG(3) = WeightG(1) : WeightG(2) = 0.8888889

    End Sub

    ''' <summary>
    ''' Removes the rows and columns of freedoms with nonzero prescribed displacement from the
    ''' stored stiffness and renumbers Lcomp so the remaining rows are 1 to the new Neff. Neff and
    ''' NumEff shrink through MatReduct.
    ''' </summary>
    Private Sub InitialSet1()
        '強制変位の変数をマトリックスから除き、有効変数を付け直す

        Dim i1 As Integer, i2 As Integer, i3 As Integer
        Dim K2 As Integer, veq() As Integer, veqn As Integer, nnk As Integer, Kx2 As Integer

        veqn = 0

        ' The first pass only counts, so veq can be sized.
        For i1 = 1 To Nbound
            Kx2 = Ndim * (Nrest(i1) - 1)
            For K2 = 1 To Ndim
                If Jdirect(i1, K2) > 0 And Vdirect(i1, K2) <> 0.0 Then veqn += 1
            Next K2
        Next i1
        If 0 < veqn Then
            ReDim veq(veqn) : veqn = 0
            For i1 = 1 To Nbound
                Kx2 = Ndim * (Nrest(i1) - 1)
                For K2 = 1 To Ndim
                    If Jdirect(i1, K2) > 0 And Vdirect(i1, K2) <> 0.0 Then
                        veqn += 1 : veq(veqn) = Lcomp(Kx2 + K2) : Lcomp(Kx2 + K2) = 0
                    End If
                Next K2
            Next i1
            ' Sorting ascending lets the removal below run from the highest row down; MatReduct
            ' renumbers rows above the removed one, so the lower rows still waiting keep their
            ' numbers.
            For i1 = 1 To veqn
                For i2 = i1 + 1 To veqn
                    If veq(i1) > veq(i2) Then
                        i3 = veq(i1) : veq(i1) = veq(i2) : veq(i2) = i3
                    End If
                Next i2
            Next i1
            ' Each call removes one row and column and decrements Neff and NumEff.
            For i1 = veqn To 1 Step -1
                i3 = veq(i1) : MatReduct(i3, Neff, NumEff)
            Next i1
            ' Renumbering in global order keeps the reduced rows in the same relative order as the
            ' matrix.
            veqn = 0 '有効な節点変数への変更を行う
            For i1 = 1 To Npoint
                nnk = Ndim * (i1 - 1)
                For K2 = 1 To Ndim
                    nnk += 1
                    If 0 < Lcomp(nnk) Then veqn += 1 : Lcomp(nnk) = veqn
                Next K2
            Next i1
        End If
    End Sub

    ''' <summary>
    ''' FLoadSet assigns, so it runs first; coordinate, surface, gravity and rotation loads then add
    ''' to TfD.
    ''' </summary>
    Private Sub InitialSet1S()
        '静荷重条件の作成

        If 0 < Nforce Then FLoadSet() '一般の集中荷重をベクトルにセット
        If 0 < NforceA Then FALoadSet() '座標位置荷重をＳＥＴ/ＡＤＤＳＥＴ
        If 0 < Nsurf Then HLoadSet() '荷重要素の荷重をベクトルにＳＥＴ
        If 0 < KindGrav Or 0 < KindRevF Then GLoadSet() '重力荷重と回転慣性力をセット
    End Sub

    ''' <summary>
    ''' Flags rows with prescribed acceleration; for frequency response these rows also get
    ''' prescribed displacement. For frequency response it also flags every active freedom of any
    ''' element touching an excitation node; those rows are left out of the peak displacement used
    ''' for convergence.
    ''' </summary>
    Private Sub InitialSet2()
        '有効変数、インデックス化を行う

        Dim kx2, i1, i2, i3, i4, L1, kd6, idw, kt As Integer

        ReDim KAccSet(Norder) : ReDim KDispSet(Norder)
        If KindElem = 0 Then idw = 20
        If KindLvib = 1 Then
            For i2 = 1 To NPvib
                kx2 = Ndim * (KPvib(i2) - 1)
                For i3 = 1 To Ndim
                    If 0 < JLoadVib(i2, i3) Then
                        kd6 = Lcomp(kx2 + i3)
                        ' The colon form puts the KDispSet assignment under the same condition, so
                        ' it happens only for active rows.
                        If 0 < kd6 Then KAccSet(kd6) = 1 : If KAnal = 1 Then KDispSet(kd6) = 1
                    End If
                Next i3
            Next i2
        End If

        ' KcheckP exists only for frequency response, the only caller of DispCheck.
        If KAnal = 1 Then '周波数応答の場合のみ
            ReDim KcheckP(Norder)
            If KindLvib = 1 Then '節点の接続チェック
                For i1 = 1 To NPvib
                    For i2 = 1 To Ndim
                        If 0 < JLoadVib(i1, i2) Then
                            For i3 = 1 To Nelem
                                kt = 0
                                For i4 = 1 To idw
                                    If NNelem(i3, i4) = KPvib(i1) Then kt = 1 : Exit For
                                Next i4
                                If 0 < kt Then     '対象加速度点と一致する解析要素
                                    For i4 = 1 To idw
                                        kx2 = Ndim * (NNelem(i3, i4) - 1)
                                        For L1 = 1 To Ndim
                                            kd6 = Lcomp(kx2 + L1)
                                            If 0 < kd6 Then KcheckP(kd6) = 1
                                        Next L1
                                    Next i4
                                End If
                            Next i3
                        End If
                    Next i2
                Next i1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the sparsity pattern in two identical walks over the nodes. The first counts the
    ''' entries into NumEff, so memory can be checked and the arrays sized; the second fills Krowpos
    ''' and Jcolnum. A node couples to every lower- or equal-numbered node that shares an element, a
    ''' spring or a two-node damper with it. Rows follow global order, and columns come out
    ''' ascending with the diagonal last.
    ''' </summary>
    Private Sub InitialSet2S()
        '解析要素単位に有効マトリックス数を数える。stackインデックスも考慮
        '帯状マトリックスデータは有効数の片側のみでよい
        'kdamp(i)=1:計算済,減衰要素

        Dim kd As Integer, kd2 As Integer, kdamp(Ndamp) As Integer
        Dim kd3 As Integer, kd4 As Integer, kd5 As Integer, kd7 As Integer, kd8 As Integer, kd9 As Integer
        Dim kv1 As Integer, kv6 As Integer, knode As Integer, kv10 As Integer, kv11 As Single, kv12 As Integer
        Dim kmem As Single
        Dim kd6 As Integer, knb(Npoint) As Integer

        If KindElem = 0 Then knode = 20
        kv1 = 0

        ' knb marks the nodes up to kd2 that couple to kd2. Entries for higher nodes may be set
        ' but are cleared before they are read in later passes.
        For kd2 = 1 To Npoint
            For kd7 = 1 To kd2 : knb(kd7) = 0 : Next kd7 '節点ｋからｋに関する連結で
            For kd3 = 1 To Nelem '全解析要素に関して連結しているなら、フラグ対応
                kd5 = 0
                For kd4 = 1 To knode
                    If NNelem(kd3, kd4) = kd2 Then kd5 = 1 : Exit For
                Next kd4
                If 0 < kd5 Then
                    For kd4 = 1 To knode
                        kd = NNelem(kd3, kd4) : knb(kd) = 1
                    Next kd4
                End If
            Next kd3
            If 0 < Nspring Then
                For kd7 = 1 To Nspring
                    kd8 = KPspring(kd7, 1) : kd9 = KPspring(kd7, 2)
                    If kd8 = kd2 Then
                        If 0 < kd9 Then
                            kd = kd9 : If kd <= kd2 Then knb(kd) = 1
                        End If
                    ElseIf kd9 = kd2 Then
                        kd = kd8 : If kd <= kd2 Then knb(kd) = 1
                    End If
                Next kd7
            End If
            ' Each two-node damper is counted once, at its higher-numbered node, where it flags
            ' the lower node; kdamp records that it is done. Dampers to a fixed point are marked
            ' done at once.
            If 0 < Ndamp Then
                For kd7 = 1 To Ndamp
                    If kdamp(kd7) = 0 Then
                        kd9 = KPdamp(kd7, 2)
                        If 0 < kd9 Then
                            kd8 = KPdamp(kd7, 1)
                            If kd8 > kd9 Then kd3 = kd8 : kd8 = kd9 : kd9 = kd3
                            If kd9 = kd2 Then knb(kd8) = 1 : kdamp(kd7) = 1
                        Else
                            kdamp(kd7) = 1
                        End If
                    End If
                Next kd7
            End If
            kv12 = 0 '離散された点ごとにカウント
            kd4 = Ndim * (kd2 - 1)
            For kd5 = 1 To Ndim
                If 0 < Lcomp(kd4 + kd5) Then
                    ' Only nodes up to kd2 are scanned, so only the lower triangle is stored.
                    For kd3 = 1 To kd2
                        If 0 < knb(kd3) Then '自身と連結点に関して
                            kd7 = Ndim * (kd3 - 1)
                            ' For a lower-numbered neighbour, all its directions are columns; for
                            ' the node itself only directions up to kd5, so the row ends on its
                            ' diagonal.
                            If kd3 < kd2 Then kv10 = Ndim Else kv10 = kd5
                            For kd8 = 1 To kv10
                                If 0 < Lcomp(kd7 + kd8) Then kv12 += 1
                            Next kd8
                        End If
                    Next kd3
                End If
            Next kd5
            kv1 += kv12
        Next kd2
        ' NumEff is the total number of stored entries.
        NumEff = kv1

        ' The free-memory figure is scaled to compare against a per-entry estimate with a 5%
        ' margin; the per-entry factor depends on the solver.
        kv11 = 1000 * FreeMemoryGet() '変数の数に対して必要なメモリー量予測
        If KindSolver = 0 Then
            kmem = 28.0 * NumEff * 1.05
        Else
            kmem = 36.0 * NumEff * 1.05
        End If
        If kmem > kv11 Then '少しでも越えるとだめなのでメモリー量は小目に取る
            ' The shortfall is shown in GB, rounded up to 0.1. Example: kmem of 2.5e9 shows 2.6.
            kmem = (Int(kmem / 100000000.0F) + 1) / 10
            MsgBox("変数の数が大き過ぎるため、配列変数のメモリーが足りません！" + vbCrLf + _
                   "反復法で必要な空きメモリー容量は約" + Str(kmem) + "ＧＢです。", , _
                   "メモリー不足")
            End
        End If

        ' Tk, Jcolnum and RKmatrix share the index space of Krowpos; Rld is needed only by
        ' ICCGsolver.
        ReDim Tk(NumEff) : ReDim Jcolnum(NumEff) : ReDim RKmatrix(NumEff)
        If 0 < KindSolver Then ReDim Rld(NumEff)

        If 0 < Ndamp Then
            For kd7 = 1 To Ndamp : kdamp(kd7) = 0 : Next kd7
        End If
        kv1 = 0 : kv6 = 0

        ' This pass must repeat the counting pass exactly, or the filled pattern would not match
        ' NumEff.
        For kd2 = 1 To Npoint
            For kd7 = 1 To kd2 : knb(kd7) = 0 : Next kd7 '節点ｋからｋに関する連結で
            For kd3 = 1 To Nelem '全解析要素に関して連結しているなら、フラグ対応
                kd5 = 0
                For kd4 = 1 To knode
                    If NNelem(kd3, kd4) = kd2 Then kd5 = 1 : Exit For
                Next kd4
                If 0 < kd5 Then
                    For kd4 = 1 To knode
                        kd = NNelem(kd3, kd4) : knb(kd) = 1
                    Next kd4
                End If
            Next kd3
            If 0 < Nspring Then
                For kd7 = 1 To Nspring
                    kd8 = KPspring(kd7, 1) : kd9 = KPspring(kd7, 2)
                    If kd8 = kd2 Then
                        If 0 < kd9 Then
                            kd = kd9 : If kd <= kd2 Then knb(kd) = 1
                        End If
                    ElseIf kd9 = kd2 Then
                        kd = kd8 : If kd <= kd2 Then knb(kd) = 1
                    End If
                Next kd7
            End If
            If 0 < Ndamp Then
                For kd7 = 1 To Ndamp
                    If kdamp(kd7) = 0 Then
                        kd9 = KPdamp(kd7, 2)
                        If 0 < kd9 Then
                            kd8 = KPdamp(kd7, 1)
                            If kd8 > kd9 Then kd3 = kd8 : kd8 = kd9 : kd9 = kd3
                            If kd9 = kd2 Then knb(kd8) = 1 : kdamp(kd7) = 1
                        Else
                            kdamp(kd7) = 1
                        End If
                    End If
                Next kd7
            End If
            kd6 = Ndim * (kd2 - 1)
            For kd5 = 1 To Ndim
                If 0 < Lcomp(kd6 + kd5) Then
                    ' A row starts when the first of its entries is about to be stored.
                    kv6 += 1 : Krowpos(kv6) = kv1 + 1
                    For kd3 = 1 To kd2
                        If 0 < knb(kd3) Then '自身と連結点に関して
                            kd7 = Ndim * (kd3 - 1)
                            If kd3 < kd2 Then kv10 = Ndim Else kv10 = kd5
                            For kd8 = 1 To kv10
                                If 0 < Lcomp(kd7 + kd8) Then
                                    kv1 += 1 : Jcolnum(kv1) = Lcomp(kd7 + kd8)
                                End If
                            Next kd8
                        End If
                    Next kd3
                End If
            Next kd5
            ' After the last node, one extra Krowpos entry closes the final row.
            If kd2 = Npoint Then Krowpos(kv6 + 1) = kv1 + 1
        Next kd2

    End Sub

    ''' <summary>
    ''' Reads row itime of FLvibTime into FLoadVib for the excited directions, in point and
    ''' direction order, then advances itime. Once itime passes NvibTime it only sets kh to 1 and
    ''' reads nothing.
    ''' </summary>
    Private Sub LoadVibNew(ByRef kh As Integer, ByRef itime As Integer)
        '次の荷重を求める

        kh = 0
        ' kh is reset to 0 on each call unless the data has run out.
        If itime > NvibTime Then kh = 1 : Exit Sub
        Dim kv4, i2d, jd As Integer

        kv4 = 0
        For i2d = 1 To NPvib
            For jd = 1 To Ndim
                If JLoadVib(i2d, jd) > 0 Then kv4 += 1 : FLoadVib(i2d, jd) = FLvibTime(itime, kv4)
            Next jd
        Next i2d
        itime = itime + 1

    End Sub

    ''' <summary>
    ''' Applies the excitation for this step. For kh 0 it interpolates linearly between FLoadVibI
    ''' and FLoadVib according to the position within the NstepF interval; for kh 1 it applies the
    ''' last row once, then sets kh to -1. A later call with kh below 0 releases prescribed
    ''' accelerations, sets KVibOff and returns kh -2.
    ''' </summary>
    Private Sub LoadVibSet(ByRef kh As Integer, ByVal kind As Integer, ByVal istep As Integer, ByVal nstepb As Integer)
        '振動点の変数をセット

        Dim i1 As Integer, i2d As Integer, kx As Integer, kd1 As Integer, kd3 As Integer
        Dim ss1 As Single, ss2 As Single, sa As Single

        '　節点振動データなら、現在時刻における荷重を求める
        If kh < 0 Then
            ' With prescribed accelerations, clearing KAccSet lets those rows move freely from now
            ' on.
            If kind = 1 Then
                For i1 = 1 To Norder '振動時の境界条件を一時無視
                    KAccSet(i1) = 0
                Next i1
            End If
            kh = -2 : KVibOff = 1 : Exit Sub
        End If

        If kh = 0 Then
            ' Example: NstepF 4 and istep 6 give ss1 = 0.5 and ss2 = 0.5, halfway between the two
            ' rows.
            ss2 = istep Mod nstepb : ss1 = ss2 / nstepb : ss2 = 1 - ss1
        End If

        For i2d = 1 To NPvib
            kx = Ndim * (KPvib(i2d) - 1)
            For kd3 = 1 To Ndim
                If JLoadVib(i2d, kd3) > 0 Then
                    If kh = 0 Then
                        sa = ss2 * FLoadVibI(i2d, kd3) + ss1 * FLoadVib(i2d, kd3)
                    Else
                        sa = FLoadVib(i2d, kd3)
                    End If
                    FLoadVibX(i2d, kd3) = sa '加速度
                    kd1 = Lcomp(kx + kd3)
                    If 0 < kd1 Then
                        ' Kind 0 puts forces into TfD; kind 1 puts accelerations into Accel2,
                        ' where KAccSet keeps them through AccelCalc.
                        If kind = 0 Then
                            TfD(kd1) = sa
                        Else
                            Accel2(kd1) = sa
                        End If
                    End If
                End If
            Next kd3
        Next i2d
        ' After the last row has been applied, kh -1 makes the next call release the excitation.
        If kh = 1 Then kh = -1

    End Sub

    ''' <summary>
    ''' Sets a sinusoidal excitation at phase 2π·istep/NdivCyc. DataFreq column 1 is the amplitude
    ''' and column 2 a phase shift in degrees. For prescribed accelerations it also sets the
    ''' matching velocity and displacement.
    ''' </summary>
    Private Sub LoadVibSet2(ByVal kind As Integer, ByVal istep As Integer)
        '周波数応答の場合に加速度を更新

        Dim i2d As Integer, jd As Integer, je As Integer, K3 As Integer, kd1 As Integer
        Dim rvt, rta2, rva, thetap As Single
        Dim rvtd, rvtv As Single

        ' 6.283185 is 2π, so rvt is the angular frequency ω.
        rvt = 6.283185F * FreqLVib '角振動数

        ' istep equal to NdivCyc gives phase 0, the same point as a full turn. The constant below,
        ' 0.017453294, is π/180 for degrees to radians.
        If istep < NdivCyc Then '現在の位相角を求める
            thetap = 6.283185F * istep / NdivCyc
        Else
            thetap = 0.0
        End If
        rta2 = 0.017453294F
        K3 = 0

        For i2d = 1 To NPvib
            kd1 = Ndim * (KPvib(i2d) - 1)
            For jd = 1 To Ndim
                If JLoadVib(i2d, jd) > 0 Then
                    K3 += 1
                    rvtd = Math.Sin(thetap + rta2 * DataFreq(K3, 2))
                    rvtv = Math.Cos(thetap + rta2 * DataFreq(K3, 2))
                    rva = DataFreq(K3, 1) * rvtd
                    FLoadVibX(i2d, jd) = rva '加速度
                    je = Lcomp(kd1 + jd)
                    If 0 < je Then
                        If kind = 0 Then
                            TfD(je) = rva
                        Else
                            Accel2(je) = rva
                            ' For a = A·sin(θ), the matching velocity is -A·cos(θ)/ω and the
                            ' displacement is -a/ω².
                            Vel2(je) = -DataFreq(K3, 1) * rvtv / rvt
                            Disp2(je) = -rva / (rvt * rvt)
                        End If
                    End If
                End If
            Next jd
        Next i2d

    End Sub

    ''' <summary>
    ''' Keeps the largest diagonal entries of M, K and C for the report. The maxima start at 0 from
    ''' their defaults, so only positive values are recorded.
    ''' </summary>
    Private Sub MatMaxCalc()
        '各マトリックスの最大要素を求める

        Dim rlf As Integer, j4 As Integer

        For rlf = 1 To Norder
            If RMmatrix(rlf) > RMmax Then RMmax = RMmatrix(rlf)
            j4 = Krowpos(rlf + 1) - 1
            If RKmatrix(j4) > RKmax Then RKmax = RKmatrix(j4)
            If 0 < KindVEqua Then
                If Cmatb(j4) > Cmax Then Cmax = Cmatb(j4)
            End If
        Next rlf

    End Sub

    ''' <summary>
    ''' Deletes row i and every entry in column i from RKmatrix and Jcolnum, then renumbers columns
    ''' above i down by one. num (NumEff) loses the removed entries and nx (Neff) drops by one.
    ''' </summary>
    Private Sub MatReduct(ByVal i As Integer, ByRef nx As Integer, ByRef num As Integer)
        '有効変数個数のマトリックスの行をすべてずらして、節点単位のマトリックスにデータを移す

        Dim kt, kt2, j3, j, jim, j2, kal, numb As Integer

        'i行に関して非ゼロ要素数

        numb = Krowpos(i + 1) - Krowpos(i) : num -= numb

        ' Removing the last row needs no shifting.
        If i < nx Then
            For j = i + 1 To nx '次行以降を前へずらす
                For j3 = Krowpos(j) To Krowpos(j + 1) - 1
                    RKmatrix(j3 - numb) = RKmatrix(j3) : Jcolnum(j3 - numb) = Jcolnum(j3)
                Next j3
                Krowpos(j - 1) = Krowpos(j) - numb
            Next j
            Krowpos(nx) = Krowpos(nx + 1) - numb
            ' After the shift, the old rows below i start at index i, so j2 runs over the rows
            ' that can hold column i within the band.
            For j = 1 To Mband - 1 '他の行の非対角要素の消去
                j2 = i + j - 1 : If nx <= j2 Then Exit For '列と枠外ならおわり
                kt2 = Krowpos(j2 + 1) - 1
                For jim = Krowpos(j2) To kt2
                    If Jcolnum(jim) = i Then   '(j2,i)要素なら
                        num -= 1
                        If jim < kt2 Then
                            For kt = jim + 1 To kt2
                                RKmatrix(kt - 1) = RKmatrix(kt) : Jcolnum(kt - 1) = Jcolnum(kt)
                            Next kt
                        End If
                        ' Removing one entry shifts every later row down by one slot, so their
                        ' starts move with it.
                        For kal = j2 + 1 To nx - 1
                            For kt = Krowpos(kal) To Krowpos(kal + 1) - 1
                                RKmatrix(kt - 1) = RKmatrix(kt) : Jcolnum(kt - 1) = Jcolnum(kt)
                            Next kt : Krowpos(kal) -= 1
                        Next kal : Krowpos(nx) -= 1 : Exit For
                    End If
                Next jim
            Next j
            For j = Krowpos(i) To num       '列番号の繰上げ
                If i < Jcolnum(j) Then Jcolnum(j) -= 1
            Next j
        End If
        ' nx is ByRef, so the caller's row count shrinks.
        nx -= 1

    End Sub

    ''' <summary>
    ''' Moves the computed state to the step-start state and clears the computed one, ready for the
    ''' next step.
    ''' </summary>
    Private Sub NewStep(ByVal nx As Integer)
        '次のステップへ移る

        Dim i As Integer

        For i = 1 To nx
            Accel1(i) = Accel2(i) : Disp1(i) = Disp2(i) : Vel1(i) = Vel2(i)
            Accel2(i) = 0.0 : Disp2(i) = 0.0 : Vel2(i) = 0.0
        Next i

    End Sub

    ''' <summary>
    ''' Applies the incomplete factor to rvec in three passes: a forward pass over the stored lower
    ''' triangle, a diagonal pass with Dd, and a backward pass with the same entries in transposed
    ''' order. The result goes to crvec.
    ''' </summary>
    Private Sub PreVecCalc(ByVal nx As Integer, ByVal rvec() As Double, ByRef crvec() As Double)
        '前処理付き残さ計算

        Dim i1, j1, j2 As Integer

        For i1 = 1 To nx
            crvec(i1) = rvec(i1)
        Next i1

        ' The forward pass uses rows in ascending order, since each needs only earlier entries of
        ' crvec.
        For i1 = 1 To nx 'Ｌ－１・Ｒｋを求める
            For j2 = Krowpos(i1) To Krowpos(i1 + 1) - 2
                j1 = Jcolnum(j2) : crvec(i1) = crvec(i1) - Rld(j2) * crvec(j1)
            Next j2 : crvec(i1) = crvec(i1) / Rld(Krowpos(i1 + 1) - 1)
        Next i1
        ' Dd holds the reciprocal pivots, so dividing by it multiplies by the pivot.
        For i1 = 1 To nx 'Ｄ－１（Ｌ－１・Ｒｋ）を求める
            crvec(i1) = crvec(i1) / Dd(i1)
        Next i1
        ' The backward pass runs from the last row and pushes each finished value into the
        ' lower-numbered rows.
        For i1 = nx To 1 Step -1 '後退代入
            crvec(i1) = crvec(i1) / Rld(Krowpos(i1 + 1) - 1)
            For j2 = Krowpos(i1) To Krowpos(i1 + 1) - 2
                j1 = Jcolnum(j2) : crvec(j1) = crvec(j1) - Rld(j2) * crvec(i1)
            Next j2
        Next i1

    End Sub

    ''' <summary>
    ''' Shows the remaining time: the step duration b1 × the steps left rmesh, divided by crate.
    ''' </summary>
    Private Sub ReqTime(ByVal crate As Single, ByVal rmesh As Single, ByVal b1 As Single)

        Dim Graph As Graphics = PictureBox2.CreateGraphics
        Dim fontBP As New Font("ＭＳ ゴシック", 9)
        Dim c, Rush As String

        ' A negative duration from crossing midnight is corrected by one day.
        Rush = "" : If b1 < 0.0 Then b1 += 86400.0
        Dim t1 As Single
        t1 = b1 * rmesh / crate
        Call TimConv(Rush, t1) : c = "残り " + Rush

        Graph.Clear(Color.White)
        Graph.DrawString(c, fontBP, Brushes.Black, 1, 1)
        Graph.Dispose() : fontBP.Dispose()

    End Sub

    Private Sub ResFile1U(ByVal mb As Integer)
        Dim c, sd As String

        ' The file at Fy is opened here and stays open until the load handler closes SwK.
        SwK = New System.IO.StreamWriter(Fy)

        If KindVEqua = 0 Then
            sd = "ＭＫ型"
        Else
            sd = "ＭＣＫ型"
        End If
        c = "＜＜" + sd + "3D振動応答解析の結果＞＞"
        SwK.WriteLine(c) : SwK.WriteLine(Title)
        c = "［入力ﾃﾞｰﾀﾌｧｲﾙ］," + Fm : SwK.WriteLine(c)        '制御値のPRINT

        If KAnal = 0 Then
            c = "一般応答"
        Else
            c = "周波数応答"
        End If
        c = "解析種類：" + c : SwK.WriteLine(c)

        If KindSLoad = 0 Then
            SwK.WriteLine("静荷重なし")
        Else
            SwK.WriteLine("静荷重有り")
        End If

        c = "＜パラメーター条件＞" : SwK.WriteLine(c)

        If KAnal = 0 Then
            c = "計算打切り時間," + Str(TimeMax) : SwK.WriteLine(c)
            c = "計算時間間隔," + Str(DTime) : SwK.WriteLine(c)
            c = "振動外力時間間隔の倍率," + Str(NstepF) : SwK.WriteLine(c)
            c = "出力時間間隔の倍率," + Str(Nstep) : SwK.WriteLine(c)
        Else
            c = "最大繰返し数," + Str(NKmax) : SwK.WriteLine(c)
            c = "１周期分割数," + Str(NdivCyc) : SwK.WriteLine(c)
            c = "収束判定誤差比率," + Str(EpsCalc) : SwK.WriteLine(c)
        End If
        sd = "-------------------------------------------------------"
        SwK.WriteLine(sd)

        If KindSolver = 0 Then
            c = "＊＊＊ 計算結果（反復法、前処理なし） ＊＊＊"
        Else
            c = "＊＊＊ 計算結果（反復法、前処理有り） ＊＊＊"
        End If
        SwK.WriteLine(c)
        ' The text gives how many index arrays of NumEff length are kept for this solver and
        ' equation form.
        c = "計算マトリックスの変数個数、ハーフバンド幅、保存インデックス数（"
        If KindSolver = 0 Then
            If KindVEqua = 0 Then '前処理なし反復法,ＭＫ型
                c += "２個）"
            Else    '前処理なし反復法,ＭＣＫ型
                c += "３個）"
            End If
        ElseIf KindVEqua = 0 Then '前処理あり反復法,ＭＫ型
            c += "３個）"
        Else '前処理あり反復法,ＭＣＫ型
            c += "４個）"
        End If
        SwK.WriteLine(c)
        c = "   " + Str(Neff) + ",   " + Str(mb) + ",   " + Str(NumEff)
        SwK.WriteLine(c)
        c = "Ｍ行列要素の最大値," + Str(RMmax) : SwK.WriteLine(c)
        If KindVEqua > 0 Then
            c = "Ｃ行列要素の最大値," + Str(Cmax) : SwK.WriteLine(c)
        End If
        c = "Ｋ行列要素の最大値," + Str(RKmax) : SwK.WriteLine(c)

    End Sub

    ''' <summary>
    ''' Writes one output block: the excitation values at each excited point, the total
    ''' displacements (static plus dynamic) at each node, and the averaged nodal stresses with
    ''' principal values. The running peaks that ResFile3 reports are updated as it goes. The first
    ''' column is time for a time history and the phase angle for frequency response.
    ''' </summary>
    Private Sub ResFile2(ByVal kh As Integer, ByVal istep As Integer)
        '動解析の中間結果データを出力

        Dim a, bl, c As String
        Dim dv As Single, i6, k3, kd3 As Integer
        Dim Kst As Integer, Kn As Integer, e, e1, sv As Single
        Dim sx, sy, sz, txy, tyz, tzx, sm1, sm2, tmax, sm As Single

        c = "-------------------------------------------------------"
        SwK.WriteLine(c)
        ' Example for frequency response: NdivCyc 36 and istep 9 give 90 degrees.
        If KAnal = 0 Then
            bl = "＜時間メッシュ番号、時間＞"
            bl = bl + "," + Str(istep) + "," + Str(TimeNew) : SwK.WriteLine(bl)
            a = "時間、" : e = TimeNew
        Else '周期内メッシュ番号、角度、周期内時間
            bl = "＜周期内メッシュ番号、角度、周期内時間＞"
            e = 360.0 * istep / NdivCyc : e1 = DTime * istep
            bl = bl + "," + Str(istep) + "," + Str(e) + "," + Str(e1)
            SwK.WriteLine(bl) : a = "角度、"
        End If

        '１．　外力データ
        SwK.WriteLine("＜振動外力データ＞")
        ' Once the excitation has ended (kh -2), no excitation values are written.
        If -2 < kh Then
            If KindLvib = 0 Then '力をデータファイルから求める
                bl = a + "節点番号、X方向外力、Y方向外力、Z方向外力"
            Else '加速度をデータファイルから求める
                bl = a + "節点番号、X方向加速度、Y方向加速度、Z方向加速度"
            End If
            SwK.WriteLine(bl)
            For i6 = 1 To NPvib
                bl = Str(e) + ",  " + Str(KPvib(i6))
                For k3 = 1 To 3
                    dv = FLoadVibX(i6, k3) : bl += ",  " + Str(dv)
                    If System.Math.Abs(dv) > System.Math.Abs(FLvibMax(k3)) Then
                        FLvibMax(k3) = dv : KFLvibMax(k3) = KPvib(i6)
                        TFLvibMax(k3) = e
                    End If
                Next k3 : SwK.WriteLine(bl)
            Next i6
        Else
            SwK.WriteLine("  なし")
        End If

        '２．　変位データ
        bl = a + "節点番号、δX、δY、δZ"
        SwK.WriteLine("＜変位データ＞") : SwK.WriteLine(bl)
        For i6 = 1 To Npoint
            bl = Str(e) + ",  " + Str(i6) '節点番号の出力
            Kn = Ndim * (i6 - 1)
            For k3 = 1 To 3
                ' A removed freedom reads Disp2(0), which no shown routine writes, so its zero
                ' from ReDim is used.
                Kst = Kn + k3 : dv = TfS(Kst) + Disp2(Lcomp(Kst))
                bl += ",  " + Str(dv)
                If System.Math.Abs(dv) > System.Math.Abs(DispMax(k3)) Then
                    DispMax(k3) = dv : KDispMax(k3) = i6 : TDispMax(k3) = e
                End If
            Next k3
            SwK.WriteLine(bl)
        Next i6
        ' At time 0 the first node sets σmax and σmin outright, so stale values cannot survive
        ' into a new run of output.
        Kst = 0 : If TimeNew = 0.0 Then Kst = 1 '応力の最大、最小値に関して初回ならセットする

        '３．　応力データ
        bl = a + "節点番号、σx、σy、σz、τxy、τyz、τzx、"
        bl += "σmax、σmin、τmax、σmises"
        SwK.WriteLine("＜応力データ＞") : SwK.WriteLine(bl)

        For i6 = 1 To Npoint
            bl = Str(e) + ",  " + Str(i6)
            ' Nodal stress is the sum from StressCalc divided by the number of elements sharing
            ' the node. A node with no element stops the program.
            If 0 < Nw(i6) Then '共有要素数で割る
                sx = Tp(i6, 1) / Nw(i6) : sy = Tp(i6, 2) / Nw(i6) : sz = Tp(i6, 3) / Nw(i6)
                txy = Tp(i6, 4) / Nw(i6) : tyz = Tp(i6, 5) / Nw(i6) : tzx = Tp(i6, 6) / Nw(i6)
                StressMain(sx, sy, sz, txy, tyz, tzx, sm1, sm2, tmax, sm)
            Else
                bl = "節点" + Str(i6) + " の応力を計算できません！"
                MsgBox(bl, , "計算エラー")
                End
            End If
            bl = bl + ",  " + Str(sx) + ",  " + Str(sy) : bl += ",  " + Str(sz) + ",  " + Str(txy)
            bl += ",  " + Str(tyz) + ",  " + Str(tzx) : bl += ",  " + Str(sm1) + ",  " + Str(sm2)
            bl += ",  " + Str(tmax) + ",  " + Str(sm) : SwK.WriteLine(bl)

            '最大、最小データに関して
            For kd3 = 1 To 10
                Select Case kd3
                    Case 1 : sv = sx
                    Case 2 : sv = sy
                    Case 3 : sv = sz
                    Case 4 : sv = txy
                    Case 5 : sv = tyz
                    Case 6 : sv = tzx
                    Case 7
                        ' σmax keeps the largest signed value and σmin the smallest; Kst is
                        ' cleared after the first node.
                        If 0 < Kst Or sm1 > StMax(7) Then
                            StMax(7) = sm1 : KStMax(7) = i6 : TStMax(7) = e
                        End If
                    Case 8
                        If 0 < Kst Or sm2 < StMax(8) Then
                            StMax(8) = sm2 : KStMax(8) = i6 : TStMax(8) = e : Kst = 0
                        End If
                    Case 9 : sv = tmax
                    Case 10 : sv = sm
                End Select
                ' The other eight quantities are tracked by absolute value, with the sign of the
                ' winner kept.
                If kd3 <> 7 And kd3 <> 8 AndAlso System.Math.Abs(sv) > Math.Abs(StMax(kd3)) Then
                    StMax(kd3) = sv : KStMax(kd3) = i6 : TStMax(kd3) = e
                End If
            Next kd3
        Next i6

    End Sub

    ''' <summary>
    ''' Writes the summary of peak values and collects the same lines, except the excitation peaks,
    ''' in CalcRes for the final message. For a frequency response that did not finish its output
    ''' cycle, it writes only the convergence status.
    ''' </summary>
    Private Sub ResFile3(ByVal iconv As Integer)

        Dim bl, a As String
        Dim i5 As Integer

        bl = "-------------------------------------------------------"
        a = "注）σmax、σminは正負込みの最大、最小。その他は絶対値の最大。"
        SwK.WriteLine(bl)
        ' Only a finished output cycle (iconv 2) gets a peak table.
        If KAnal = 1 And iconv < 2 Then
            If iconv = 0 Then
                SwK.WriteLine("収束なし")
            Else
                SwK.WriteLine("最終回に収束有り")
            End If
            Exit Sub
        End If

        SwK.WriteLine("＜最大値データ＞") : SwK.WriteLine(a)
        '全体として
        CalcRes = "＜最大値データ＞" + Cr + a
        ' The last column is time for a time history and the phase angle otherwise.
        a = "変数項目、  最大値、          節点番号、"
        If KAnal = 0 Then
            a += "   時間"
        Else
            a += "   周期内角度"
        End If
        SwK.WriteLine(a) : CalcRes += Cr + a

        For i5 = 1 To 3 '振動外力データの最大値の出力
            If FLvibMax(i5) <> 0.0 Then
                Select Case i5
                    Case 1 : a = "Ｆvx"
                    Case 2 : a = "Ｆvy"
                    Case 3 : a = "Ｆvz"
                End Select : a += ",  "
                ' Padding with Space aligns the columns at 10, 30 and 42 characters.
                a = a + Space(10 - Len(a)) + Str(FLvibMax(i5)) + ",  "
                a = a + Space(30 - Len(a)) + Str(KFLvibMax(i5)) + ",  "
                a = a + Space(42 - Len(a)) + Str(TFLvibMax(i5))
                SwK.WriteLine(a)
            End If
        Next i5
        For i5 = 1 To 3 '変位データの出力
            Select Case i5
                Case 1 : a = "δX"
                Case 2 : a = "δY"
                Case 3 : a = "δZ"
            End Select : a += ",  "
            a = a + Space(10 - Len(a)) + Str(DispMax(i5)) + ",  "
            a = a + Space(30 - Len(a)) + Str(KDispMax(i5)) + ",  "
            a = a + Space(42 - Len(a)) + Str(TDispMax(i5))
            SwK.WriteLine(a) : CalcRes += Cr + a
        Next i5
        For i5 = 1 To 10 '応力データの出力
            Select Case i5
                Case 1 : a = "σx"
                Case 2 : a = "σy"
                Case 3 : a = "σz"
                Case 4 : a = "τxy"
                Case 5 : a = "τyz"
                Case 6 : a = "τzx"
                Case 7 : a = "σmax"
                Case 8 : a = "σmin"
                Case 9 : a = "τmax"
                Case 10 : a = "σmises"
            End Select : a += ",  "
            a = a + Space(10 - Len(a)) + Str(StMax(i5)) + ",  "
            a = a + Space(30 - Len(a)) + Str(KStMax(i5)) + ",  "
            a = a + Space(42 - Len(a)) + Str(TStMax(i5))
            SwK.WriteLine(a) : CalcRes += Cr + a
        Next i5

    End Sub

    ''' <summary>
    ''' Imposes the value ub at row K of the Tk/TfD system while keeping it symmetric. Every stored
    ''' entry in row K or column K is moved to the right-hand side as -entry·ub and then zeroed, the
    ''' diagonal becomes 1, and TfD(K) becomes ub.
    ''' </summary>
    Private Sub RestCond(ByVal K As Integer, ByVal mb As Integer, ByVal nx As Integer, ByVal ub As Single)
        '拘束条件のセット

        Dim kc, k2, K3, nml, Kdd As Integer

        ' Row K itself holds the entries left of the diagonal, paired with rows of lower number.
        If 1 < K Then
            For kc = Krowpos(K) To Krowpos(K + 1) - 2  '対角より左の要素
                If 0 < kc Then '境界節点の外力をリセットする
                    If Not ub = 0.0 Then
                        k2 = Jcolnum(kc) : TfD(k2) = TfD(k2) - Tk(kc) * ub
                    End If
                    Tk(kc) = 0.0
                End If
            Next kc
        End If

        ' Entries below the diagonal in column K sit in later rows within the band and are found
        ' by StoreIndex.
        If K < nx Then
            Kdd = mb : If nx < K + mb - 1 Then Kdd = nx - K + 1
            For nml = 2 To Kdd
                StoreIndex(K + nml - 1, K, kc) '(K+nml-1,K)要素を検索
                If 0 < kc Then
                    If Not ub = 0.0 Then
                        K3 = K + nml - 1 : TfD(K3) = TfD(K3) - Tk(kc) * ub
                    End If
                    Tk(kc) = 0.0
                End If
            Next nml
        End If

        ' With the row and column cleared, the solve returns exactly ub for this row.
        kc = Krowpos(K + 1) - 1 '対角要素
        Tk(kc) = 1.0 : TfD(K) = ub

    End Sub

    ''' <summary>
    ''' Adds springs to Tk and their preload to TfD. A spring with no second node subtracts its
    ''' three Cspring values from the diagonals and adds Fspring per direction. A two-node spring
    ''' uses direction cosines c and the first Cspring and Fspring columns: k·c·cᵀ is subtracted
    ''' within each node's block and added to the coupling block, while the load is added at the
    ''' start node and subtracted at the end node.
    ''' </summary>
    Private Sub SpringSet()
        '集中バネ要素のマトリックスセット

        Dim nodess, nzero, Seff, i1, j1, kc, knode2, knod2, j2 As Integer, K3 As Integer
        Dim renn2 As Single, cosspr(3), TF(3) As Single
        Dim RS(3), FS(3), TProt(3) As Single

        For j2 = 1 To Nspring
            ' Grounded springs act per global direction, with no direction cosines.
            If KPspring(j2, 2) = 0 Then
                knode2 = Ndim * (KPspring(j2, 1) - 1)
                For i1 = 1 To 3
                    knode2 = knode2 + 1 : Seff = Lcomp(knode2)
                    If 0 < Seff Then
                        K3 = Krowpos(Seff + 1) - 1
                        Tk(K3) = Tk(K3) - Cspring(j2, i1)
                        TfD(Seff) = TfD(Seff) + Fspring(j2, i1)
                    End If
                Next i1
            Else
                ' nodess and nzero become the global offsets of the two ends.
                nodess = KPspring(j2, 1) : nzero = KPspring(j2, 2)
                RS(1) = Xdata(nodess) : RS(2) = Ydata(nodess) : RS(3) = Zdata(nodess)
                FS(1) = Xdata(nzero) : FS(2) = Ydata(nzero) : FS(3) = Zdata(nzero)
                CosCalc2(RS, FS, cosspr) '起点のばね力を求める
                For i1 = 1 To 3
                    TProt(i1) = Cspring(j2, 1) * cosspr(i1)
                    TF(i1) = Fspring(j2, 1) * cosspr(i1)
                Next i1
                nodess = Ndim * (nodess - 1) : nzero = Ndim * (nzero - 1)
                For i1 = 1 To 2 'ｉ１：１は始点、２は終点
                    If i1 = 1 Then
                        knode2 = nodess : renn2 = 1.0 '始点なら＋
                    Else
                        knode2 = nzero : renn2 = -1.0 '終点なら−
                    End If
                    For j1 = 1 To 3
                        knode2 = knode2 + 1 : Seff = Lcomp(knode2)
                        If 0 < Seff Then
                            K3 = Krowpos(Seff + 1) - 1 '対角成分
                            ' Diagonal term of this direction.
                            Tk(K3) = Tk(K3) - TProt(j1) * cosspr(j1)
                            TfD(Seff) = TfD(Seff) + renn2 * TF(j1)
                            ' Same-node off-diagonals are written into the rows of the later
                            ' directions, which keeps them in the lower triangle.
                            If j1 < 3 Then
                                For kc = j1 + 1 To 3
                                    K3 = knode2 + kc - j1 : knod2 = Lcomp(K3)
                                    If 0 < knod2 Then
                                        StoreIndex(knod2, Seff, K3)
                                        Tk(K3) = Tk(K3) - TProt(j1) * cosspr(kc)
                                    End If
                                Next kc
                            End If

                            ' The coupling block is written once, from the lower-numbered end,
                            ' into the rows of the higher-numbered node.
                            If i1 = 1 And nodess < nzero Then
                                For kc = 1 To 3
                                    K3 = nzero + kc : knod2 = Lcomp(K3)
                                    If 0 < knod2 Then
                                        StoreIndex(knod2, Seff, K3)
                                        Tk(K3) = Tk(K3) + TProt(j1) * cosspr(kc)
                                    End If
                                Next kc
                            ElseIf i1 = 2 And nzero < nodess Then
                                For kc = 1 To 3
                                    K3 = nodess + kc : knod2 = Lcomp(K3)
                                    If 0 < knod2 Then
                                        StoreIndex(knod2, Seff, K3) : Tk(K3) = Tk(K3) + TProt(j1) * cosspr(kc)
                                    End If
                                Next kc
                            End If
                        End If
                    Next j1
                Next i1
            End If
        Next j2

    End Sub

    ''' <summary>
    ''' Scatters the lower triangle of Ek into Tk. Each pair of active element freedoms is stored at
    ''' (larger effective row, smaller), because only the lower triangle exists.
    ''' </summary>
    Private Sub StoreS()
        '要素単位のマトリックスをスタック流ソルバー用に横へ圧縮する

        Dim rv As Integer, rv1 As Integer, rv2 As Integer, Keff As Integer, Ksav As Integer

        For rv = 1 To Nvar
            rv1 = NPrefer(rv)
            If 0 < rv1 Then
                For rv2 = 1 To rv
                    Keff = NPrefer(rv2)
                    If 0 < Keff Then
                        ' Two element freedoms can map to any effective rows, so the order is
                        ' checked; Ek is symmetric, so Ek(rv, rv2) serves either way.
                        If rv1 < Keff Then
                            StoreIndex(Keff, rv1, Ksav)
                            Tk(Ksav) = Tk(Ksav) + Ek(rv, rv2)
                        Else
                            StoreIndex(rv1, Keff, Ksav)
                            Tk(Ksav) = Tk(Ksav) + Ek(rv, rv2)
                        End If
                    End If
                Next rv2
            End If
        Next rv

    End Sub

    ''' <summary>
    ''' Returns in kbx the stored index of entry (i, j), or 0 when the pattern has no such entry; i
    ''' must be the row, with j ≤ i.
    ''' </summary>
    Private Sub StoreIndex(ByVal i As Integer, ByVal j As Integer, ByRef kbx As Integer)
        '(i,j)要素のインデックスを求める（見つからなければ0）

        Dim j2 As Integer

        kbx = 0

        For j2 = Krowpos(i) To Krowpos(i + 1) - 1   '指定された要素のインデックス検索
            If Jcolnum(j2) = j Then kbx = j2 : Exit Sub
            ' Columns ascend, so the search stops once it passes j.
            If Jcolnum(j2) > j Then Exit For
        Next j2

    End Sub

    ''' <summary>
    ''' Computes nodal stresses from the total displacement, static TfS plus dynamic Disp2. For each
    ''' element it evaluates the 27 Gauss-point stresses, maps them to the 20 nodes with Tr, and
    ''' adds them into Tp while Nw counts the contributions. ResFile2 divides the sums by the
    ''' counts.
    ''' </summary>
    Private Sub StressCalc()
        '共通節点の応力集中率の計算

        Dim nu2, kc, kz, kz2, kkn, inumb, jd, j3, adress, kd As Integer
        Dim knod3, idw, kudz, kk, ku As Integer
        Dim e, rnu As Single

        ' idw is the number of Gauss points and knod3 the number of element nodes.
        If KindElem = 0 Then idw = 27 : knod3 = 20 : TrSet(Tr)
        kkn = 1 : kz2 = 0
        For kc = 1 To Npoint
            Nw(kc) = 0
            For kudz = 1 To Nstress
                Tp(kc, kudz) = 0.0
            Next kudz
        Next kc

        Application.DoEvents()

        kz = 0
        For nu2 = 1 To Nelem       '応力集中率の取得
            inumb = 0
            For jd = 1 To knod3
                kd = NNelem(nu2, jd) : adress = Ndim * (kd - 1)
                For j3 = 1 To Ndim
                    inumb = inumb + 1 : adress = adress + 1
                    ' Eu follows the element's node-major order, matching the columns of Db.
                    Eu(inumb) = TfS(adress) + Disp2(Lcomp(adress))
                Next j3
            Next jd

            ' kkn 1 makes ElemMatrix compute stresses rather than stiffness.
            ElemMatrix(nu2, kkn, kz2, e, rnu)

            For kc = 1 To knod3
                For kudz = 1 To Nstress
                    Spoint(kc, kudz) = 0.0
                    ' Each node's stress is a Tr-weighted sum over the 27 Gauss points.
                    For kk = 1 To idw
                        Spoint(kc, kudz) += Tr(kc, kk) * Sgaus(kk, kudz)
                    Next kk
                Next kudz
            Next kc

            ' Every element sharing a node adds its own extrapolated value.
            For ku = 1 To knod3
                kd = NNelem(nu2, ku) : Nw(kd) += 1
                For kudz = 1 To Nstress
                    Tp(kd, kudz) += Spoint(ku, kudz)
                Next kudz
            Next ku
            If kz < 99 Then
                kz += 1
            Else
                Application.DoEvents()
                kz = 0
            End If
        Next nu2
    End Sub

    ''' <summary>
    ''' Finds the largest and smallest principal stresses, the maximum shear and the von Mises
    ''' stress from the six components. The principal values are roots of the characteristic cubic,
    ''' each found by EquaCalc in a bracket beyond the cubic's turning points.
    ''' </summary>
    Private Sub StressMain(ByVal sx As Single, ByVal sy As Single, ByVal sz As Single, ByVal txy As Single, ByVal tyz As Single, ByVal tzx As Single, ByRef sm1 As Single, ByRef sm2 As Single, ByRef tmax As Single, ByRef sm As Single)

        Dim var As Single, c As Single, kdz As Single, spm1 As Single, spm2 As Single
        Dim ae As Single, be As Single, ce As Single, ft As Single, bb As Single, bx As Single
        Dim kk As Integer
        Dim cg(2) As Single

        ' The cubic is λ³ + cg(2)·λ² + cg(1)·λ + cg(0), with cg(2) = -I1, cg(1) = I2 and cg(0) =
        ' -I3 of the stress tensor.
        cg(2) = -(sx + sy + sz)
        var = sx * sy + sy * sz + sz * sx
        c = txy * txy + tyz * tyz + tzx * tzx : cg(1) = var - c
        var = sx * sy * sz
        c = sx * tyz * tyz + sy * tzx * tzx + sz * txy * txy
        kdz = 2 * txy * tyz * tzx
        cg(0) = -(var - c + kdz)

        ' spm1 and spm2 are where the cubic's slope is zero; the largest root lies above spm2 and
        ' the smallest below spm1.
        var = cg(2) ^ 2 - 3 * cg(1)
        c = Math.Sqrt(var)
        spm1 = (-cg(2) - c) / 3 : spm2 = (-cg(2) + c) / 3
        ' ae and be become the largest and smallest of the six components.
        ae = sx : be = sx
        For kk = 1 To 5
            Select Case kk
                Case 1
                    ce = sy
                Case 2
                    ce = sz
                Case 3
                    ce = txy
                Case 4
                    ce = tyz
                Case 5
                    ce = tzx
            End Select
            If ce > ae Then
                ae = ce
            ElseIf ce < be Then
                be = ce
            End If
        Next kk

        ' The spread of the components, max minus min, sets how far the brackets reach beyond the
        ' turning points.
        var = ae - be
        bx = spm2 : bb = spm2 : ft = spm2 + var
        EquaCalc(cg, bx, bb, ft) : sm1 = bx
        bx = spm1 : bb = spm1 - var : ft = spm1
        EquaCalc(cg, bx, bb, ft) : sm2 = bx
        tmax = 0.5 * (sm1 - sm2)
        ' Von Mises: √(½·Σ(normal differences)² + 3·Σ shear²).
        var = 0.5 * ((sx - sy) ^ 2 + (sy - sz) ^ 2 + (sz - sx) ^ 2)
        var = var + 3 * (txy ^ 2 + tyz ^ 2 + tzx ^ 2)
        sm = CSng(Math.Sqrt(var))

    End Sub

    ''' <summary>
    ''' Zeroes the first nx entries of TfD before a step's loads are set.
    ''' </summary>
    Private Sub TfVecClear(ByVal nx As Integer)
        'ベクトルの初期化、荷重の初期設定

        Dim i As Integer

        For i = 1 To nx
            TfD(i) = 0.0
        Next i

    End Sub

    ''' <summary>
    ''' Splits seconds into hours, minutes and seconds; the seconds are rounded after adding 1.
    ''' Example: 3725.4 gives 1 h, 2 min and CInt(6.4) = 6 s.
    ''' </summary>
    Private Sub TimConv(ByRef tima As String, ByVal rsec As Single)
        '秒からhour min secに変更

        Dim rmin, rhour As Single

        rhour = Int(rsec / 3600) : rsec -= rhour * 3600
        ' Adding 1 means a remaining time is never shown as 0 s.
        rmin = Int(rsec / 60) : rsec = CInt(rsec + 1 - rmin * 60)
        tima = Str(rhour) + "h" + Str(rmin) + "min" + Str(rsec) + "s"

    End Sub

    ''' <summary>
    ''' Returns the seconds between two times, from clock fields including milliseconds.
    ''' </summary>
    Private Function TimeLap(ByVal date1 As DateTime, ByVal date2 As DateTime) As Single
        'ターンアラウンドタイムを計算する
        Dim kti1, Kti2, rval As Single

        ' If the dates differ, one day is added, so a step that crosses midnight still gives a
        ' positive span.
        rval = 0.0 : If Not date1.Date = date2.Date Then rval += 86400

        kti1 = 3600 * date1.Hour + 60 * date1.Minute + date1.Second
        kti1 += 0.001 * date1.Millisecond
        Kti2 = rval + 3600 * date2.Hour + 60 * date2.Minute + date2.Second
        Kti2 += 0.001 * date2.Millisecond

        TimeLap = Kti2 - kti1

    End Function

    ''' <summary>
    ''' Rebuilds the Newmark effective matrix M + (DTime/2)·C + Beta·DTime²·K in Tk, from RMmatrix,
    ''' Cmatb and RKmatrix.
    ''' </summary>
    Private Sub TKmatSet()
        '当該ステップ用のマトリックスセット

        Dim i As Integer, j As Integer
        Dim rsec, Esec As Single

        For i = 1 To NumEff
            Tk(i) = 0.0
        Next i

        ' With Beta 0.25 and DTime 0.01, the stiffness factor is 2.5e-5 and the damping factor
        ' 0.005.
        rsec = 0.5 * DTime : Esec = Beta * DTime * DTime

        For i = 1 To Norder
            ' The mass is diagonal, so only each row's diagonal slot receives it.
            j = Krowpos(i + 1) - 1 : Tk(j) = RMmatrix(i)
        Next i
        For i = 1 To NumEff
            If 0 < KindVEqua Then Tk(i) = Tk(i) + rsec * Cmatb(i)
            Tk(i) = Tk(i) + Esec * RKmatrix(i)
        Next i

    End Sub
End Class
