''' <summary>
''' Runs a three-dimensional finite-element vibration response analysis on 20-node solid elements
''' and writes the results to a text file through SwK. The Load handler drives the whole run. It
''' renumbers nodes, builds boundary data and the skyline profile, and assembles stiffness into Tk.
''' It may solve a static case, then removes prescribed components and builds mass and damping.
''' Newmark steps then run either over time up to TimeMax or over repeated load cycles until the
''' peak displacement settles. TfD is both right-hand side and solution, Tk is refactorized in place
''' every step, and RKmatb keeps the unfactorized stiffness.
''' </summary>
Public Class FEM3VRCal4
    ''' <summary>
    ''' Opened by ResFile1U, written by ConvResult, ResFile2 and ResFile3, and closed at the end of
    ''' the Load handler, so every writing call must fall between those two points.
    ''' </summary>
    Dim SwK As System.IO.StreamWriter
    ''' <summary>
    ''' Mband is copied from MBAND1 and limits the rows RestCond clears inside AccelCalc. KVibOff
    ''' becomes 1 once LoadVibSet finds the load data exhausted, after which AccelCalc no longer
    ''' pins the input accelerations.
    ''' </summary>
    Dim KindTime, KVibOff, Mband, Nbound, NbTime As Integer '打切り時間の型、振動停止の目印、最大ハーフバンド幅
    ''' <summary>
    ''' NBvar counts constrained components, not nodes. Neff starts as Nall minus the zero-valued
    ''' fixed components and drops by one for every MatReduct call; NumEff is the skyline length,
    ''' equal to Idiag of the last equation.
    ''' </summary>
    Dim NBvar, Neff, NumEff As Integer      '境界条件考慮後の変数個数、保存インデックス数
    ''' <summary>
    ''' Beta is set to 0.25 in the Load handler before any Newmark step. DeltaMax is reset to zero
    ''' at the start of each load cycle and raised by DispCheck, so it holds the cycle's peak
    ''' displacement; DeltaMaxb keeps the previous cycle's peak for the convergence test.
    ''' </summary>
    Dim Beta, Cmax, DeltaMax, DeltaMaxb As Single    'ベータ、Ｃの最大値、変位の最大値、旧反復の変位最大
    ''' <summary>
    ''' Both start at zero and only grow in MatMaxCalc, so a matrix whose diagonal entries are all
    ''' negative reports zero.
    ''' </summary>
    Dim RKmax, RMmax As Single
    ''' <summary>
    ''' Index 0 is never used; 1 to 3 follow the X, Y, Z components and 1 to 10 follow the ten
    ''' stress columns written by ResFile2. Each node-number array pairs with a value array and a
    ''' time array, and ResFile2 updates all three together.
    ''' </summary>
    Dim KDispMax(3), KFLvibMax(3), KStMax(10) As Integer    '最大値に対する節点番号配列
    Dim DispMax(3), FLvibMax(3), StMax(10), TDispMax(3), TFLvibMax(3) As Single
    ''' <summary>
    ''' StressCalc multiplies Tr row by row with the 27 Gauss-point stresses in Sgaus to get values
    ''' at the 20 element nodes, so its shape must stay 20 by 27.
    ''' </summary>
    Dim Tr(20, 27), TStMax(10) As Single     'Tr:補間マトリックス、ST*:応力各項目の最大値
    ''' <summary>
    ''' Cmatb and RKmatb share the skyline layout given by Idiag and hold NumEff entries; RMmatb
    ''' holds only the Norder diagonal masses.
    ''' </summary>
    Dim Cmatb() As Single
    Dim RKmatb() As Single    'RKmatb:Kマトリックス
    Dim RMmatb() As Single
    ''' <summary>
    ''' Idiag(k) is the position of the diagonal of column k in the skyline arrays, and Idiag(0)
    ''' stays 0. Column k holds Idiag(k)-Idiag(k-1) rows ending at k, and entry (i,k) with i&lt;=k
    ''' sits at Idiag(k)-k+i when that index exceeds Idiag(k-1). Example: Idiag(9)=20, Idiag(10)=24
    ''' gives column 10 rows 7 to 10, with row 8 at position 22.
    ''' </summary>
    Dim Idiag() As Integer   '下三角スカイライン行列
    Dim Jdirect(,) As Integer
    ''' <summary>
    ''' Set to 1 by InitialSet2 for equations whose acceleration is given by the input, so AccelCalc
    ''' keeps the input value and InitAdjust does not blend it; LoadVibSet clears all flags once the
    ''' input data runs out.
    ''' </summary>
    Dim KAccSet() As Integer    '加速度の設定済チェック配列
    Dim KBfix() As Integer      'KBfix:境界条件のある節点番号配列
    Dim KcheckP() As Integer    'KcheckP:入力荷重のある位置の節点にあるかチェック配列
    Dim KCLvib() As Integer     '振動荷重のある節点の配列
    ''' <summary>
    ''' Flags equations whose velocity and displacement DispCalc leaves alone; set only in the
    ''' periodic analysis, where LoadVibSet2 writes them directly.
    ''' </summary>
    Dim KDispSet() As Integer   '変位の設定済チェック配列
    ''' <summary>
    ''' Indexed by the full address Ndim*(Kcomp(node)-1)+component, that is in renumbered node
    ''' order, and holding the equation number or 0 for a removed component. Numbers rise with the
    ''' address, which InitialSet2S, StoreS, DampSet and SpringSet rely on when they address the
    ''' upper triangle.
    ''' </summary>
    Dim Lcomp() As Integer
    Dim Nrest() As Integer
    Dim Nw() As Integer          'Nw(Ｉ):節点Ｉでの変数の個数
    ''' <summary>
    ''' Accel0, Disp0 and Vel0 are allocated only in the periodic analysis and hold the state at the
    ''' start of the current load cycle for InitAdjust.
    ''' </summary>
    Dim Accel0() As Double
    Dim Accel1() As Double      'Accel1:前ステップでの加速度配列
    Dim Accel2() As Double
    Dim B(,) As Double
    Dim D(,) As Double
    Dim Db(,) As Double         'Dm*Bm
    Dim Disp0() As Double
    Dim Disp1() As Double       'Disp1:前ステップでの変位配列
    Dim Disp2() As Double
    Dim Ek(,) As Double       '局所要素マトリックス
    Dim Eu() As Double          '変位
    Dim FLoadVib(,) As Single   '時間メッシュまでの振動荷重
    Dim FLoadVibI(,) As Single  '各行先頭時の振動荷重
    Dim FLoadVibX(,) As Single  'FLoadVibX:計算範囲の振動荷重
    Dim Sgaus(,) As Double
    Dim Spoint(,) As Double
    ''' <summary>
    ''' Filled with loads, then overwritten in place by Solver2 with the solution, so after
    ''' AccelCalc or the static solve it holds accelerations or displacements by equation number.
    ''' </summary>
    Dim TfD() As Double          'TfD(Ｉ):下三角スカイライン方程式の外力配列
    ''' <summary>
    ''' Indexed by the original node address Ndim*(node-1)+component, not through Kcomp; it holds
    ''' the static displacement or the prescribed values and is added to Disp2 whenever
    ''' displacements or stresses are reported.
    ''' </summary>
    Dim TfS() As Single       'TfS(Ｉ):強制変位の外力配列
    ''' <summary>
    ''' Working copy of the current system matrix in skyline layout; Solver1 overwrites it with its
    ''' factors, so TKmatSet rebuilds it before every dynamic solve.
    ''' </summary>
    Dim Tk() As Double
    ''' <summary>
    ''' Tp sums the extrapolated stresses per node over the elements sharing it and Nw counts those
    ''' elements; ResFile2 divides one by the other for the averaged nodal stress.
    ''' </summary>
    Dim Tp(,) As Double
    Dim Vdirect(,) As Single
    Dim VBfix() As Double
    Dim Vel0() As Double        '繰返し開始時の速度
    Dim Vel1() As Double        'Vel1:前ステップでの速度配列
    Dim Vel2() As Double        'Vel2:今ステップでの速度配列

    ''' <summary>
    ''' Solves one Newmark step for the new accelerations. TfD must already hold the external load
    ''' of the new step. The method subtracts C times the predicted velocity v+dt/2·a and K times
    ''' the predicted displacement u+dt·v+(0.5-Beta)·dt²·a. It then rebuilds Tk through TKmatSet,
    ''' pins input accelerations with RestCond while input is active, and solves. DispCalc then uses
    ''' Accel2 to advance velocity and displacement.
    ''' </summary>
    Private Sub AccelCalc(ByVal mh As Integer)
        '＜機能＞    観測点の新加速度の計算
        '            ニューマーク・ベータ法
        '＜入力＞    MH              マトリックスのハーフバンド幅
        '＜初期値＞  Accel1()        1ステップ前の加速度
        '           Disp1()         1ステップ前の変位
        '           RKmatb()        Kに係わる係数マトリックス
        '           RMmatb()        Ｍマトリックス
        '           TfD()           外力ベクトル
        '＜出力＞    Accel2()        計算された加速度
        '           TfD()           外力ベクトル
        Dim K, I, IB, IH, C As Integer
        Dim DSum, T, TT As Double
        Dim TH As Single

        If KindVEqua = 1 Then    '     粘性Ｃがある場合
            T = 0.5 * DTime
            ' With material damping and no dampers CmatSet fills only diagonal positions, so only
            ' the diagonal product is needed here; TKmatSet takes the matching branch.
            If KindDamp = 1 And Ndamp = 0 Then '         材料　Ｃ=αＭ+ΒＫ
                For I = 1 To Norder
                    TT = Cmatb(Idiag(I)) * (Vel1(I) + T * Accel1(I))
                    TfD(I) = TfD(I) - TT
                Next I
            Else       '     Ｃ=Σ係数×Ｋ
                For I = 1 To Norder
                    DSum = 0.0#
                    ' First the stored part of column I, the rows at or above the diagonal; IB
                    ' turns skyline position K back into a row number, for example Idiag(I)=30 and
                    ' K=28 give row I-2.
                    For K = Idiag(I - 1) + 1 To Idiag(I)
                        IB = I - (Idiag(I) - K)
                        DSum = DSum + Cmatb(K) * (Vel1(IB) + T * Accel1(IB))
                    Next K
                    If I < Norder Then
                        IH = I + mh - 1
                        If IH > Norder Then IH = Norder
                        For K = (I + 1) To IH
                            IB = Idiag(K) - K + I
                            If IB > Idiag(K - 1) Then
                                DSum = DSum + Cmatb(IB) * (Vel1(K) + T * Accel1(K))
                            End If
                        Next K
                    End If
                    TfD(I) = TfD(I) - DSum
                Next I
            End If
        End If
        ' Same two-part product for K times the predicted displacement; with Beta=0.25 and
        ' DTime=0.01, T is 0.000025.
        T = (0.5 - Beta) * DTime * DTime
        For I = 1 To Norder
            DSum = 0.0#
            For K = Idiag(I - 1) + 1 To Idiag(I)
                IB = I - (Idiag(I) - K)
                TT = Disp1(IB) + DTime * Vel1(IB) + T * Accel1(IB)
                DSum = DSum + RKmatb(K) * TT
            Next K
            If I < Norder Then
                IH = I + mh - 1
                If IH > Norder Then IH = Norder
                For K = (I + 1) To IH
                    IB = Idiag(K) - K + I
                    If IB > Idiag(K - 1) Then
                        TT = Disp1(K) + DTime * Vel1(K) + T * Accel1(K)
                        DSum = DSum + RKmatb(IB) * TT
                    End If
                Next K
            End If
            TfD(I) = TfD(I) - DSum
        Next I

        ' Tk is rebuilt here because the previous Solver1 call replaced it with factors.
        Call TKmatSet()
        ' Accel2 of each input equation was set by LoadVibSet before this call, and RestCond turns
        ' that value into a fixed condition on the system.
        If KindLvib = 1 And KVibOff = 0 Then    '振動荷重オンの場合
            For K = 1 To NLvib
                C = KCLvib(K)
                TH = Accel2(C)
                Call RestCond(C, Mband, Norder, TH)
            Next K
        End If

        Call Solver1(Norder)
        Call Solver2(Mband, Norder)

        ' Input equations keep the value already in Accel2, which RestCond also fixed as their
        ' solution.
        For K = 1 To Norder
            If KAccSet(K) = 0 Then Accel2(K) = TfD(K)
        Next K
    End Sub

    ''' <summary>
    ''' Gives the starting accelerations from M·a=F alone, dividing each load by the diagonal mass;
    ''' stiffness and damping play no part, which fits the zero displacement and velocity the state
    ''' arrays start with. The reciprocals are formed in TM first, so a non-positive mass stops the
    ''' program before any acceleration is written.
    ''' </summary>
    Private Sub AccelInit()
        '＜機能＞    新加速度の初期値を計算
        '＜初期値＞  RMmatb()
        Dim I As Integer
        Dim TT As Single
        Dim TM() As Single
        ReDim TM(Norder)

        For I = 1 To Norder
            TT = RMmatb(I)
            ' A zero or negative diagonal mass shows a data error and ends the program with End,
            ' so no result file is completed.
            If TT <= 0.0# Then
                MsgBox("質量マトリックスが正でありません！", , "データエラー")
                End
            End If
            TM(I) = 1.0F / TT
        Next I

        For I = 1 To Norder
            Accel2(I) = TM(I) * TfD(I)
        Next I
    End Sub

    ''' <summary>
    ''' Lists the equation numbers of the input components in the order node, then X, Y, Z, the same
    ''' order in which JLoadVib is scanned in LoadVibNew and LoadVibSet2; constrained components are
    ''' skipped and take no slot.
    ''' </summary>
    Private Sub AccelPointSet()
        '＜入力＞    NPvib, KPvib(),JLoadVib(,),Lcomp(),Ndim,
        '＜出力＞    KCLvib()
        Dim I, J, K, IB, [IF] As Integer
        ReDim KCLvib(NLvib)

        K = 0
        For I = 1 To NPvib
            IB = Ndim * (Kcomp(KPvib(I)) - 1)
            For J = 1 To Ndim
                If JLoadVib(I, J) > 0 Then
                    [IF] = Lcomp(IB + J)
                    If [IF] > 0 Then
                        K = K + 1
                        KCLvib(K) = [IF]
                    End If
                End If
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' Builds the 6 by Nvar matrix B for one integration point from the values Dx, Dy and Dz. Rows
    ''' 1 to 3 take the X, Y and Z components singly and rows 4 to 6 pair them as xy, yz and zx, the
    ''' same order as the stress columns written by ResFile2. Node J owns columns Ndim*(J-1)+1 to
    ''' +3.
    ''' </summary>
    Private Sub BMatrix()
        '＜機能＞    要素内１点のＢマトリックスを計算
        '＜入力＞    Nstress,Nvar,Dx(),Dy(),Dz(),
        '＜出力＞    B()
        Dim I, J, J3, N As Integer
        '＜初期値の設定＞
        If KindElem = 0 Then N = 20
        ' Each node writes only nine of its eighteen entries, so the rest must be cleared on every
        ' call.
        For I = 1 To Nstress
            For J = 1 To Nvar
                B(I, J) = 0.0#
            Next J
        Next I

        For J = 1 To N     'Ｊ：節点番号
            J3 = Ndim * (J - 1)    'Ｊ3:主変数の基本アドレス
            B(1, J3 + 1) = Dx(J)   '行列Ｂのセット
            B(2, J3 + 2) = Dy(J)
            B(3, J3 + 3) = Dz(J)
            B(4, J3 + 1) = Dy(J)
            B(4, J3 + 2) = Dx(J)
            B(5, J3 + 2) = Dz(J)
            B(5, J3 + 3) = Dy(J)
            B(6, J3 + 1) = Dz(J)
            B(6, J3 + 3) = Dx(J)
        Next J
    End Sub

    ''' <summary>
    ''' Builds the damping matrix C in the skyline layout of RKmatb. It must run after InitialSet1,
    ''' MmatSet and the copy of Tk into RKmatb, because it reads the reduced K, the diagonal mass
    ''' and the final equation numbers.
    ''' </summary>
    Private Sub CmatSet()
        '＜機能＞    粘性マトリックスＣを生成
        '＜入力＞    Ndamp,KPdamp(,),DataDamp(,),Cmatrix(),
        '           Kcomp(),Lcomp(),Idiag(),NumEff,
        '           Norder
        '＜出力＞    Cmatb()
        Dim I, J, K, KB, KK As Integer
        ReDim Cmatb(NumEff)

        ' Proportional damping: CoeffK·K over every skyline entry plus CoeffM·M on the diagonal
        ' only, since M is diagonal. Example: CoeffK=0.001, a K diagonal of 5000, CoeffM=0.2 and
        ' mass 2 give 5.4.
        If KindDamp = 0 Then    '材料として設定された場合
            For I = 1 To NumEff
                Cmatb(I) = CoeffK * RKmatb(I)
            Next I
            For I = 1 To Norder
                K = Idiag(I)
                Cmatb(K) = Cmatb(K) + CoeffM * RMmatb(I)
            Next I
        Else         'Ｃが要素データから作成されている場合
            ' KK moves on only for free components, so Cmatrix is read as a packed list over free
            ' components in original node order; off-diagonal positions stay zero in this branch.
            KK = 0
            For K = 1 To Npoint
                J = Ndim * (Kcomp(K) - 1)
                For I = 1 To Ndim
                    J = J + 1
                    KB = Lcomp(J)
                    If KB > 0 Then
                        KK = KK + 1
                        Cmatb(Idiag(KB)) = Cmatrix(KK)
                    End If
                Next I
            Next K
        End If

        ' Dampers are added on top of either kind of C.
        If Ndamp > 0 Then Call DampSet()
    End Sub

    ''' <summary>
    ''' Integrates over the element with Ngaus points per direction; with the three-point rule set
    ''' in InitBase that is 27 points, numbered 1 to 27 by NG for JacobElem and Sgaus. istage 0 adds
    ''' B-transpose·D·B times the point weight to Ek; any other istage stores D·B·Eu, the stress at
    ''' each point, in Sgaus instead.
    ''' </summary>
    Private Sub CoeffMatrix(ByVal ie As Integer, ByVal istage As Integer)
        '＜機能＞    局所要素マトリックスＥＫを生成
        '＜入力＞    Ngaus,Nstress,Nvar,PosGaus(),WeightG(),
        '           D(,),Dx(),Dy(),Dz(),Eu()
        '＜出力＞    Ｅk(,),Sgaus(,)
        Dim I, II, J, K, N, NB, NG, NA, NS As Integer
        Dim rq, s, t, r As Single
        Dim det As Double
        '＜計算実行＞
        NG = 0
        For I = 1 To Ngaus
            r = PosGaus(I)
            For J = 1 To Ngaus
                s = PosGaus(J)
                For K = 1 To Ngaus
                    NG = NG + 1
                    t = PosGaus(K)
                    Call ShapeFunc(1, r, s, t)
                    Call JacobElem(ie, 0, NG, det)
                    ' rq is the volume weight of this point: the three Gauss weights times det
                    ' from JacobElem.
                    rq = det * WeightG(I) * WeightG(J) * WeightG(K)
                    Call BMatrix()      'Bマトリックス作成
                    For N = 1 To Nstress
                        For NB = 1 To Nvar
                            Db(N, NB) = 0.0#
                            For NS = 1 To Nstress
                                Db(N, NB) = Db(N, NB) + D(N, NS) * B(NS, NB)
                            Next NS
                        Next NB
                        ' Stress for row N is Db row N times the element displacements Eu, which
                        ' StressCalc fills before calling.
                        If istage > 0 Then   'Sgaus()の作成
                            Sgaus(NG, N) = 0.0#
                            II = 0
                            For NA = 1 To 20
                                For NB = 1 To Ndim
                                    II = II + 1
                                    Sgaus(NG, N) = Sgaus(NG, N) + Db(N, II) * Eu(II)
                                Next NB
                            Next NA
                        End If
                    Next N
                    ' Only NB >= NA is summed because StoreS reads only that half; Ek must already
                    ' be zeroed by ElemMatrix, as this only adds.
                    If istage = 0 Then        'Ek(,)の作成
                        For NA = 1 To Nvar
                            For NB = NA To Nvar
                                For NS = 1 To Nstress
                                    Ek(NA, NB) = Ek(NA, NB) + B(NS, NA) * Db(NS, NB) * rq
                                Next NS
                            Next NB
                        Next NA
                    End If
                Next K
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' Writes the iteration count and the old peak, new peak and their difference to the result
    ''' file. iconv picks the label: the Load handler passes 0 on the cycle where convergence is
    ''' first found and 1 at the end of the extra output cycle.
    ''' </summary>
    Private Sub ConvResult(ByVal iconv As Integer, ByVal ik As Integer)
        '＜機能＞    収束計算結果の出力
        '＜入力＞    DeltaMax,DeltaMaxb
        Dim CDL, CS As String
        Dim TD As Single

        CDL = "-------------------------------------------------------"
        TD = Math.Abs(DeltaMax - DeltaMaxb)
        SwK.WriteLine(CDL)
        If iconv = 0 Then
            CS = "収束繰返し回数," & Str(ik)
        Else
            CS = "繰返し回数," & Str(ik)
        End If
        SwK.WriteLine(CS)
        CS = "旧変位、新変位、差," & Str(DeltaMaxb) & ","
        CS = CS & Str(DeltaMax) & "," & Str(TD)
        SwK.WriteLine(CS)
    End Sub

    ''' <summary>
    ''' Adds each damper to Cmatb as a two-node element along one direction. The coefficient
    ''' DataDamp(I,4) times the direction-cosine product TC(a)·TC(b) is added to the start node's 3
    ''' by 3 block and to the end node's block, and subtracted from the coupling block. With no end
    ''' node the direction points toward the coordinates DataDamp(I,1..3) and only the start node
    ''' block changes.
    ''' </summary>
    Private Sub DampSet()
        Dim I, J, JD, JH, K, KA, KB, KC As Integer
        Dim TD, TD11, TD12 As Single
        Dim Kcod(3), Kvdmp(3), TC(3), T1(3), T2(3) As Single

        For I = 1 To Ndamp
            JD = KPdamp(I, 1)    '開始点の節点
            T2(1) = Xdata(JD)
            T2(2) = Ydata(JD)
            T2(3) = Zdata(JD)
            J = KPdamp(I, 2)    '終点の節点
            If J > 0 Then
                T1(1) = Xdata(J)
                T1(2) = Ydata(J)
                T1(3) = Zdata(J)
            Else
                T1(1) = DataDamp(I, 1)
                T1(2) = DataDamp(I, 2)
                T1(3) = DataDamp(I, 3)
            End If
            Call CosCalc2(T2, T1, TC)  '方向余弦を計算
            TD11 = DataDamp(I, 4)
            KC = Ndim * (Kcomp(JD) - 1)
            For KA = 1 To 3           '開始点の自由度が拘束か検索
                Kcod(KA) = Lcomp(KC + KA)
            Next KA
            ' Only b >= a is visited because the symmetric block is stored once; position
            ' Idiag(KC)-KC+K needs K <= KC, which holds because a node's equation numbers rise
            ' with the component.
            For KA = 1 To 3
                K = Kcod(KA)
                If K > 0 Then
                    TD12 = TC(KA) * TD11
                    For KB = KA To 3
                        KC = Kcod(KB)
                        If KC > 0 Then
                            JH = Idiag(KC) - KC + K
                            Cmatb(JH) = Cmatb(JH) + TD12 * TC(KB)
                        End If
                    Next KB
                End If
            Next KA
            If J > 0 Then
                KC = Ndim * (Kcomp(J) - 1)
                For KA = 1 To 3           '終点の自由度が拘束か検索
                    Kvdmp(KA) = Lcomp(KC + KA)
                Next KA
                For KA = 1 To 3
                    K = Kvdmp(KA)
                    If K > 0 Then
                        TD12 = TC(KA) * TD11
                        For KB = KA To 3
                            KC = Kvdmp(KB)
                            If KC > 0 Then
                                JH = Idiag(KC) - KC + K
                                Cmatb(JH) = Cmatb(JH) + TD12 * TC(KB)
                            End If
                        Next KB
                        ' The coupling block is filled once, from the end node side; the smaller
                        ' equation of each pair is used as the row so the entry lands in the
                        ' stored upper triangle.
                        For KB = 1 To 3
                            KC = Kcod(KB)
                            If KC > 0 Then
                                TD = TD12 * TC(KB)
                                If KC > K Then
                                    JH = Idiag(KC) - KC + K
                                Else
                                    JH = Idiag(K) - K + KC
                                End If
                                Cmatb(JH) = Cmatb(JH) - TD
                            End If
                        Next KB
                    End If
                Next KA
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Advances velocity and displacement with the Newmark formulas after AccelCalc:
    ''' v2=v1+dt/2·(a1+a2) and u2=u1+dt·v1+(0.5-Beta)·dt²·a1+Beta·dt²·a2. With Beta 0.25 both
    ''' acceleration weights equal dt²/4. Equations flagged in KDispSet keep the values LoadVibSet2
    ''' wrote.
    ''' </summary>
    Private Sub DispCalc()
        '＜機能＞    観測点の新変位の計算
        '            ニューマーク・ベータ法
        '＜入力＞    Norder
        '           DTime       解析の時間間隔
        '           Accel1(),Accel2()  1ステップ前と今ステップの加速度
        '           Disp1()         １ステップ前の変位
        '           Vel1(),Vel2()   1ステップ前と今ステップの速度
        Dim I As Integer
        Dim TT, TX, T As Double

        TT = 0.5 * DTime
        For I = 1 To Norder
            If KDispSet(I) = 0 Then
                Vel2(I) = Vel1(I) + TT * (Accel1(I) + Accel2(I))
            End If
        Next I

        TT = (0.5 - Beta) * DTime * DTime
        TX = Beta * DTime * DTime
        For I = 1 To Norder
            If KDispSet(I) = 0 Then
                T = Disp1(I) + DTime * Vel1(I)
                Disp2(I) = T + TT * Accel1(I) + TX * Accel2(I)
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Raises DeltaMax to the largest absolute new displacement over equations not flagged in
    ''' KcheckP, which leaves out every component of the elements around the input nodes. KcheckP
    ''' exists only in the periodic analysis, the only place this is called.
    ''' </summary>
    Private Sub DispCheck()
        Dim I As Integer
        Dim T, TD As Single

        TD = 0.0#
        For I = 1 To Norder
            If KcheckP(I) = 0 Then
                T = Math.Abs(Disp2(I))
                If T > TD Then TD = T
            End If
        Next I

        If TD > DeltaMax Then DeltaMax = TD
    End Sub

    ''' <summary>
    ''' Prepares one element: the material matrix D, a cleared Ek, the node coordinates XE, YE, ZE
    ''' and NPrefer; CoeffMatrix then integrates. kb is the material number D was last built for,
    ''' and callers pass the same variable across elements, so D is rebuilt only when the material
    ''' changes. Example: elements with materials 1, 1, 2 build D twice.
    ''' </summary>
    Private Sub ElemMatrix(ByVal ie As Integer, ByVal istage As Integer, _
        ByRef kb As Integer, ByRef e As Single, ByRef rnu As Single)
        '＜機能＞    要素マトリックスのセット
        '＜入力＞    KindElem,Nvar,Nstress,Kcomp(),
        '           NNelem(,),Lcomp(), 
        '           ie        要素番号
        '           istage    各マトリックスの計算段階(1:Sgaus(), 0:Ek)
        '           NumMat()  要素の材料番号
        '           DataMat(,) 材料定数row:材料番号,col:1-(E,rnu)
        '           kb        計算済の材料番号
        '＜出力＞    kb,e,rnu,D(,),Ek(,)
        Dim I, J, K, KV, N As Integer
        Dim f1, f2, f3 As Single
        '＜初期値＞
        If KindElem = 0 Then N = 20
        K = NumMat(ie)
        If K <> kb Then
            '＜行列Ｄの作成＞
            For I = 1 To Nstress
                For J = 1 To Nstress
                    D(I, J) = 0.0#
                Next J
            Next I

            kb = K
            e = DataMat(K, 1)   'Ｅ
            rnu = DataMat(K, 2)       'ポアソン比

            ' Isotropic elasticity: f2=E(1-ν)/((1+ν)(1-2ν)), f3=Eν/((1+ν)(1-2ν)) and shear modulus
            ' E/(2(1+ν)). Example: E=200000, ν=0.3 gives f2≈269231, f3≈115385 and shear≈76923. ν
            ' must differ from 0.5 and -1, or a division by zero follows.
            f1 = e / ((1.0F + rnu) * (1.0F - 2.0F * rnu))
            f2 = f1 * (1.0F - rnu)
            f3 = f1 * rnu      'Ｄ行列の成分
            f1 = e / (2.0F * (1.0F + rnu))
            D(1, 1) = f2
            D(2, 2) = f2
            D(3, 3) = f2
            D(1, 2) = f3
            D(1, 3) = f3
            D(2, 1) = f3
            D(2, 3) = f3
            D(3, 1) = f3
            D(3, 2) = f3
            D(4, 4) = f1
            D(5, 5) = f1
            D(6, 6) = f1
        End If        'if k<>kbの場合終わり

        '＜行列Ekの初期化＞
        For I = 1 To Nvar
            For J = 1 To Nvar
                Ek(I, J) = 0.0#
            Next J
        Next I

        ' NPrefer maps each of the Nvar local variables, node by node and X, Y, Z within a node,
        ' to its equation number or 0; StoreS uses it to place Ek.
        J = 0
        For N = 1 To N
            I = NNelem(ie, N)  '節点番号の呼出し
            XE(N) = Xdata(I)
            YE(N) = Ydata(I)
            ZE(N) = Zdata(I)
            KV = Ndim * (Kcomp(I) - 1)    '拘束コード参照データの基本番地
            For K = 1 To Ndim      '主変数の番号
                J = J + 1
                KV = KV + 1
                NPrefer(J) = Lcomp(KV)     'J：主変数の整理番号
            Next K
        Next N
        If KindElem = 0 Then Call CoeffMatrix(ie, istage)
    End Sub

    ''' <summary>
    ''' Finds one root of the cubic EquaValue by regula falsi between xleft and xright, which must
    ''' bracket a sign change. Each pass takes the chord crossing and keeps the end whose value has
    ''' the opposite sign. It stops when |f| drops below a millionth of |f| at the starting guess,
    ''' or after 100 passes. If both ends give equal values it returns xleft, which covers the
    ''' zero-width interval StressMain passes for zero stress.
    ''' </summary>
    Private Sub EquaCalc(ByVal cbuf() As Single, ByRef xanswer As Single, ByVal xleft As Single, ByVal xright As Single)
        '＜機能＞    はさみうち法による３次方程式の解の計算
        '＜入力＞    XLEFT,XRIGHT       値の存在範囲
        '<出力＞    XANSWER
        Dim YLEFT, YRIGHT, YANSWER, Yc, TD As Single
        Dim I, ITMAX As Integer

        YANSWER = EquaValue(cbuf, xanswer)
        ' If the starting guess is already an exact root, Yc is 0 and only the 100-pass cap ends
        ' the loop.
        Yc = Math.Abs(YANSWER) * 0.000001
        ITMAX = 100
        I = 0
        Do
            YLEFT = EquaValue(cbuf, xleft)
            YRIGHT = EquaValue(cbuf, xright)
            TD = YRIGHT - YLEFT
            If TD = 0.0# Then
                xanswer = xleft
                Exit Sub
            End If
            xanswer = (xleft * YRIGHT - xright * YLEFT) / TD
            YANSWER = EquaValue(cbuf, xanswer)
            If YANSWER * YRIGHT > 0.0# Then
                xright = xanswer
            Else
                xleft = xanswer
            End If
            I = I + 1
        Loop Until Math.Abs(YANSWER) < Yc Or I = ITMAX
    End Sub

    ''' <summary>
    ''' Monic cubic x³+c2·x²+c1·x+c0, with the coefficients in cbuf(2), cbuf(1) and cbuf(0).
    ''' </summary>
    Private Function EquaValue(ByVal cbuf() As Single, ByVal xb As Single) As Single
        '＜機能＞    ３次関数の値
        EquaValue = xb ^ 3 + cbuf(2) * xb * xb + cbuf(1) * xb + cbuf(0)
    End Function

    ''' <summary>
    ''' Turns loads given at coordinates into nodal loads: ElemFA returns the element ie holding the
    ''' point, and each component is spread over that element's nodes with the weights in Shape as
    ''' ElemFA leaves them. The values are added into TfD.
    ''' </summary>
    Private Sub FALoadSet()
        '＜機能＞    入力された座標位置の荷重の入力荷重ベクトルの作成
        '＜入力＞    NforceA,XFA(),YFA(),ZFA(),Shape()
        '           ForceA(,)   　荷重データ
        '＜出力＞    TfD()
        Dim I, J, K, ie, [IF], N, ID As Integer
        Dim xin, yin, zin, xx, yy, zz As Single

        If KindElem = 0 Then N = 20
        '＜要素の特定など＞
        Call AxisCheck(1, Nelem, Rlenmax, AxisMax, AxisMin, Xdata, Ydata, Zdata)
        EpsL = (Rlenmax * 0.00001)    '軸方向の指定誤差の許容値を設定
        CInc = 3.0#        '荷重の初期値に対する倍率
        CRed = 0.2#
        '＜入力荷重を節点荷重に＞
        For I = 1 To NforceA
            xin = XFA(I)
            yin = YFA(I)
            zin = ZFA(I)
            Call ElemFA(ie, xx, yy, zz, xin, yin, zin)
            ' A point outside every element shows a message and closes the form; the Load handler
            ' checks IsDisposed right after the static loads and stops.
            If ie = 0 Then
                MsgBox("座標位置荷重の座標が構造外にあります！", , "データエラー")
                Close()
                Exit Sub
            End If
            For J = 1 To N    '要素の節点番号
                K = NNelem(ie, J)    '節点番号
                [IF] = Ndim * (Kcomp(K) - 1)    '拘束コードのアドレスの基本成分
                For K = 1 To Ndim        '主変数の成分
                    ID = [IF] + K
                    If Lcomp(ID) > 0 Then
                        TfD(Lcomp(ID)) = TfD(Lcomp(ID)) + Shape(J) * ForceA(I, K)
                    End If
                Next K
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' Writes the nodal loads straight into TfD. It assigns instead of adding, so it runs first in
    ''' InitialLoad, and a node listed twice keeps its later entry.
    ''' </summary>
    Private Sub FLoadSet()
        '＜機能＞    入力荷重ベクトルの作成
        '＜入力＞    Nforce,KPforce(),Force(,)   　荷重データ
        '           Lcomp(),Ndim
        '＜出力＞    TfD()
        Dim I, J, K, N As Integer

        '＜荷重を指定するコードからＴfDへの書込＞
        For I = 1 To Nforce
            N = KPforce(I)   '節点番号
            K = Ndim * (Kcomp(N) - 1)   '拘束コード表示のアドレス基本番地
            For J = 1 To Ndim
                K = K + 1
                If Lcomp(K) > 0 Then       '拘束無し節点はＴfDに格納
                    TfD(Lcomp(K)) = Force(I, J)
                End If
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' Adds body loads element by element. For gravity the element mass, ρ summed over the point
    ''' weights, is lumped to nodes in proportion to ρ·wt·Shape², scaled so the nodal masses sum to
    ''' the element mass, then multiplied by GravMulti per direction. For rotation each integration
    ''' point adds mass/AccGrav·Shape·ω²·r to the two components across the rotation axis, with
    ''' ω=2π·RevPS.
    ''' </summary>
    Private Sub GLoadSet()
        '＜機能＞    要素の自重と遠心力による節点荷重をセットする。
        '＜入力＞    KindElem,Nelem,Nvar,Ngaus,
        '           PosGaus(),WeightG()
        '           KindGrav重力の場合＞０
        '           KindRevF   OFF=0  Z軸回転=1  X軸回転=2  Y軸回転=3
        '           RevPS      回転数（/ｓ)
        '           NumMat(),DataMat(),Xdata(),Ydata(),Zdata(),Ndim
        '           XG(),YG(),ZG()
        '＜出力＞    TfD()
        Dim IP, IE, I, J, K, N, KV, K1, K2, IH, M, KB, KM, JK, NA, NG As Integer
        Dim f1, f2, det, wt, rho, omg2, ra, rb, ratio, fz, r, s, t, smass, tmass As Double
        Dim Wm(20) As Double

        If KindElem = 0 Then NA = 20
        If KindRevF > 0 Then
            JK = 1
            ' Example: RevPS=10 gives ω≈62.83 and omg2≈3948.
            f1 = 6.283185F * RevPS     '角速度
            omg2 = f1 * f1
        End If
        KB = 0
        For IE = 1 To Nelem
            KM = NumMat(IE)
            If KM <> KB Then
                rho = DataMat(KM, 3)    '密度
                KM = KB
            End If
            For N = 1 To NA
                Wm(N) = 0.0#
                IP = NNelem(IE, N)
                XE(N) = Xdata(IP)
                YE(N) = Ydata(IP)
                ZE(N) = Zdata(IP)
            Next N
            tmass = 0.0#
            smass = 0.0#
            If KindElem = 0 Then
                NG = 0
                For I = 1 To Ngaus
                    r = PosGaus(I)
                    For J = 1 To Ngaus
                        s = PosGaus(J)
                        For K = 1 To Ngaus
                            NG = NG + 1
                            t = PosGaus(K)
                            Call ShapeFunc(1, r, s, t)
                            Call JacobElem(IE, JK, NG, det)
                            wt = det * WeightG(I) * WeightG(J) * WeightG(K)
                            f1 = rho * wt
                            If KindGrav > 0 Then    '自重
                                tmass = tmass + f1
                                For IP = 1 To 20
                                    f2 = f1 * Shape(IP) * Shape(IP)
                                    smass = smass + f2
                                    Wm(IP) = Wm(IP) + f2
                                Next IP
                            End If
                            If KindRevF > 0 Then    '遠心力
                                fz = f1 / AccGrav
                                ' K1 and K2 are the two components across the rotation axis and
                                ' ra, rb the matching coordinates XG, YG or ZG of point NG: case 1
                                ' uses Y and Z, case 2 Z and X, case 3 X and Y.
                                Select Case KindRevF
                                    Case 1
                                        K1 = 2
                                        K2 = 3
                                        ra = YG(NG)
                                        rb = ZG(NG)
                                    Case 2
                                        K1 = 3
                                        K2 = 1
                                        ra = ZG(NG)
                                        rb = XG(NG)
                                    Case 3
                                        K1 = 1
                                        K2 = 2
                                        ra = XG(NG)
                                        rb = YG(NG)
                                End Select
                                For N = 1 To 20
                                    f2 = fz * Shape(N)
                                    IP = NNelem(IE, N)
                                    KV = Ndim * (Kcomp(IP) - 1)
                                    IH = KV + K1
                                    If Lcomp(IH) > 0 Then
                                        TfD(Lcomp(IH)) = TfD(Lcomp(IH)) + f2 * omg2 * ra
                                    End If
                                    IH = KV + K2
                                    If Lcomp(IH) > 0 Then
                                        TfD(Lcomp(IH)) = TfD(Lcomp(IH)) + f2 * omg2 * rb
                                    End If
                                Next N
                            End If
                        Next K
                    Next J
                Next I
            End If
            ' ratio rescales the squared-shape weights to the true mass. Example: tmass=2.0 and
            ' smass=0.5 give ratio 4, so the nodal weights quadruple and again sum to 2.0.
            If KindGrav > 0 And smass <> 0.0# Then    '自重を節点に配分
                ratio = tmass / smass
                For N = 1 To NA
                    f1 = Wm(N) * ratio
                    IP = NNelem(IE, N)
                    KV = Ndim * (Kcomp(IP) - 1)
                    For M = 1 To 3
                        KV = KV + 1
                        f2 = f1 * GravMulti(M)
                        If Lcomp(KV) > 0 Then
                            TfD(Lcomp(KV)) = TfD(Lcomp(KV)) + f2
                        End If
                    Next M
                Next N
            End If
        Next IE
    End Sub

    ''' <summary>
    ''' Turns face pressures into nodal loads. For each loaded face SurfaceCond gives the face nodes
    ''' Jface, the face kind KF and the fixed local coordinate in P, and SurfaceVector gives the
    ''' direction Rsurf from the face centre and two face nodes. At every Gauss point on the face,
    ''' the pressure times Shape times a surface factor is subtracted along Rsurf at the eight face
    ''' nodes.
    ''' </summary>
    Private Sub HLoadSet()
        '＜機能＞    分布荷重(surface force)の入力荷重ベクトルの作成
        '＜入力＞    KindElem,Nsurf,KPsurf(,)
        '           PosGaus(),WeightG(),[Jface()]
        '           Pnorm()       　荷重データ
        '           Kcomp(),Ndim,NNelem(,),Shape,Xdata(),Ydata()
        '＜出力＞    TfD()
        Dim I, J, K, ie, [IF], N, KF, NP, NN, NS, L, KP, KC As Integer
        Dim N11, N12, L1, N13 As Integer
        Dim f0, f01, xm, ym, zm, TT As Double
        Dim Jface(8) As Integer
        Dim Rsurf(3), TX(3), TY(3), TZ(3), P(3) As Single

        If KindElem = 0 Then
            NP = 8
            NN = 20
            L1 = 4
        End If
        '＜入力荷重を節点荷重に＞
        For I = 1 To Nsurf
            ie = KPsurf(I, 1)
            K = KPsurf(I, 2)
            If KindElem = 0 Then
                Call SurfaceCond(K, KF, Jface, P)
            End If
            For J = 1 To NN    '要素の節点番号
                [IF] = NNelem(ie, J)    '節点番号
                XE(J) = Xdata([IF])
                YE(J) = Ydata([IF])
                ZE(J) = Zdata([IF])
            Next J
            xm = 0.0#
            ym = 0.0#
            zm = 0.0#
            ' Only the four nodes at even positions of Jface are averaged for the centre, and
            ' positions 2 and 4 supply the other two points passed to SurfaceVector.
            For J = 2 To NP Step 2
                K = Jface(J)     'Kは要素内の節点番号
                [IF] = NNelem(ie, K)
                xm = xm + Xdata([IF])
                ym = ym + Ydata([IF])
                zm = zm + Zdata([IF])
                Select Case J
                    Case 2
                        TX(2) = Xdata([IF])
                        TY(2) = Ydata([IF])
                        TZ(2) = Zdata([IF])
                    Case 4
                        TX(3) = Xdata([IF])
                        TY(3) = Ydata([IF])
                        TZ(3) = Zdata([IF])
                End Select
            Next J
            TX(1) = xm / L1    '面の中心の座標を設定
            TY(1) = ym / L1
            TZ(1) = zm / L1
            '面の法線ベクトルを計算。Rsurf()をセット
            Call SurfaceVector(Rsurf, TX, TY, TZ)

            ' KF picks which two local coordinates, N11 and N12, run over the Gauss points, while
            ' N13 keeps the value SurfaceCond put in P.
            If KindElem = 0 Then
                Select Case KF
                    Case 1
                        N11 = 1
                        N12 = 2
                        N13 = 3
                    Case 2
                        N11 = 1
                        N12 = 3
                        N13 = 2
                    Case 3
                        N11 = 2
                        N12 = 3
                        N13 = 1
                End Select
                J = 0
                For K = 1 To Ngaus
                    P(N11) = PosGaus(K)
                    For NS = 1 To Ngaus
                        P(N12) = PosGaus(NS)
                        J = J + 1
                        Call ShapeFunc(1, P(1), P(2), P(3))      '形状関数の計算
                        Call JacobElem2(ie, J, f01, Jface)
                        ' f0 is the length of column N13 of RinvJ as left by JacobElem2, times
                        ' both Gauss weights, and serves as the area factor of this point.
                        f0 = 0.0#
                        For L = 1 To 3
                            TT = RinvJ(L, N13)
                            f0 = f0 + TT * TT
                        Next L
                        f0 = Math.Sqrt(f0) * WeightG(K) * WeightG(NS)
                        For L = 1 To 8
                            KP = Jface(L)
                            N = Kcomp(NNelem(ie, KP))
                            ' Because the product is subtracted below, a positive Pnorm pushes
                            ' against the direction of Rsurf.
                            TT = Pnorm(I) * Shape(KP) * f0
                            [IF] = Ndim * (N - 1)
                            For KC = 1 To 3
                                [IF] = [IF] + 1
                                If Lcomp([IF]) > 0 Then '拘束無し節点はＴfDに格納
                                    TfD(Lcomp([IF])) = TfD(Lcomp([IF])) - TT * Rsurf(KC)
                                End If
                            Next KC
                        Next L
                    Next NS
                Next K
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Relaxes the periodic iteration: each free equation restarts the next cycle at 60 percent of
    ''' the previous cycle's starting state plus 40 percent of the state just reached. Example:
    ''' Accel0=1.0 and Accel2=2.0 give 1.4. The blended state also becomes the new cycle start, and
    ''' NewStep afterwards copies it into the previous-step arrays.
    ''' </summary>
    Private Sub InitAdjust(ByVal nx As Integer)
        '＜機能＞    初期値流用計算のために、加速度変位速度の初期値調整
        Dim I As Integer
        Dim T1, T2 As Single

        T1 = 0.6
        T2 = 1.0F - T1
        For I = 1 To nx
            If KAccSet(I) = 0 Then
                Accel2(I) = T1 * Accel0(I) + T2 * Accel2(I)
                Disp2(I) = T1 * Disp0(I) + T2 * Disp2(I)
                Vel2(I) = T1 * Vel0(I) + T2 * Vel2(I)
            End If
            Accel0(I) = Accel2(I)
            Disp0(I) = Disp2(I)
            Vel0(I) = Vel2(I)
        Next I
    End Sub

    ''' <summary>
    ''' Sizes the element work arrays, merges point and face boundary conditions into a sorted list,
    ''' numbers the equations and sets the three-point Gauss rule. Components fixed at zero leave
    ''' Lcomp here. Non-zero prescribed components stay as unknowns so the static solve can impose
    ''' them before InitialSet1 removes them. Must run after Kcomp is final and before InitialSet2S.
    ''' </summary>
    Private Sub InitBase()
        '＜機能＞    配列の寸法を確定＋配列宣言
        '＜入力＞    KindElem,KAnal,Npoint,Kcomp(),
        '           NboundP,NrestP(),JdirectP(,),VdirectP(,)
        '           NboundS,KBsurf(,),JdirectS(,),VdirectS(,),Kboundfree
        '           DTime
        '＜出力＞    Nrest(),Jdirect(,),Vdirect(,),NBvar,KBfix(),VBfix(),Lcomp(),Neff
        Dim I, J, K, NX, NS, N, KB, NP, KFS, KI, NFX As Integer
        Dim KR, NR, KNF, KD As Integer
        Dim [IF] As Integer
        Dim Jface() As Integer
        Dim NrestW() As Integer      '境界条件のある節点番号の作業配列
        Dim JdirectW(,) As Integer
        Dim VdirectW(,) As Single
        Dim KBflag() As Integer      '未処理の境界条件節点の目印

        If KindElem = 0 Then
            Nvar = 60
            NFX = 8
        End If
        Nstress = 6
        Nall = (Ndim * Npoint)
        ReDim NPrefer(Nvar)
        ReDim Ek(Nvar, Nvar)
        ReDim B(Nstress, Nvar)
        ReDim D(Nstress, Nstress)
        ReDim Db(Nstress, Nvar)
        ReDim Nw(Npoint)
        ReDim Eu(Nvar)
        ReDim Sgaus(27, Nstress)
        ReDim Spoint(20, Nstress)
        ReDim Tp(Npoint, Nstress)
        ReDim TfS(Nall)

        '＜境界条件が設定のある節点番号配列の設定＞
        NS = NboundP
        ' Each constrained face adds NFX=8 node entries, so the working lists can hold every point
        ' and face entry before duplicates are merged.
        If NboundS > 0 Then NS = NS + NFX * NboundS
        If NS > 0 Then
            ReDim NrestW(NS), JdirectW(NS, Ndim), VdirectW(NS, Ndim)
            K = 0
            If NboundP > 0 Then
                For NP = 1 To NboundP    '集中境界条件の場合
                    K = K + 1    '境界条件のかけられる節点番号
                    NrestW(K) = NrestP(NP)
                    For I = 1 To Ndim
                        JdirectW(K, I) = JdirectP(NP, I)
                        VdirectW(K, I) = VdirectP(NP, I)
                    Next I
                Next NP
            End If
            If NboundS > 0 Then   '境界にかかる場合
                ReDim Jface(8)
                For KFS = 1 To NboundS     '面を指定する場合
                    [IF] = KBsurf(KFS, 1)     '要素番号
                    KNF = KBsurf(KFS, 2)    '面番号
                    If KindElem = 0 Then    '要素タイプの場合
                        Call SurfaceSet([IF], KNF, Jface)
                    End If
                    For KD = 1 To NFX      '面に係わっている節点の数
                        K = K + 1    '境界条件のかけられる節点番号配列番号
                        NrestW(K) = Jface(KD)
                        For I = 1 To Ndim
                            JdirectW(K, I) = JdirectS(KFS, I)
                            VdirectW(K, I) = VdirectS(KFS, I)
                        Next I
                    Next KD
                Next KFS
            End If

            '強制変位のある節点が重複していたら、２カ所目を削除
            NR = NS
            ' When a node appears again, the later entry's constrained directions are merged into
            ' the first entry: a direction is taken over if the first leaves it free or holds a
            ' smaller value. Example: first x fixed at 0.0, later x at 0.5, so the first becomes
            ' 0.5. The later entry is then dropped by zeroing its node number.
            For NP = 1 To NR
                For K = (NP + 1) To NS
                    If NrestW(NP) = NrestW(K) Then
                        For I = 1 To Ndim
                            If JdirectW(K, I) > 0 Then
                                NX = 0
                                If JdirectW(NP, I) = 0 Then
                                    NX = 1
                                ElseIf VdirectW(K, I) > VdirectW(NP, I) Then
                                    NX = 1
                                End If
                                If NX > 0 Then
                                    JdirectW(NP, I) = 1
                                    VdirectW(NP, I) = VdirectW(K, I)
                                End If
                            End If
                        Next I
                        NrestW(K) = 0
                    End If
                Next K
            Next NP

            '境界条件のある節点番号をNrest()に集める。
            Nbound = 0
            For NP = 1 To NS
                If NrestW(NP) > 0 Then Nbound = Nbound + 1
            Next NP
            ReDim Nrest(Nbound), Jdirect(Nbound, Ndim), Vdirect(Nbound, Ndim)
            ' Selection sort by original node number; each pass takes the smallest remaining entry
            ' and zeros it in NrestW.
            For K = 1 To Nbound     '節点番号の若い順に並べる
                NX = 0
                'NrestW()の中の最小値を求め、KRに配列番号をセット
                For J = 1 To NS
                    If NrestW(J) > 0 Then
                        If NX = 0 Then
                            KR = J
                            NX = 1
                        ElseIf NrestW(J) < NrestW(KR) Then
                            KR = J
                        End If
                    End If
                Next J
                Nrest(K) = NrestW(KR)
                For N = 1 To Ndim
                    Jdirect(K, N) = JdirectW(KR, N)
                    Vdirect(K, N) = VdirectW(KR, N)
                Next N
                NrestW(KR) = 0
            Next K
        End If

        '境界条件のある変数個数を求める
        ReDim KBflag(Nbound)
        NBvar = 0
        For K = 1 To Nbound
            KBflag(K) = 1
            For J = 1 To Ndim
                If Jdirect(K, J) <> 0 Then NBvar = NBvar + 1
            Next J
        Next K
        ReDim KBfix(NBvar), VBfix(NBvar)
        KI = 0
        ' Second selection sort, now by renumbered index Kcomp, so KBfix holds full addresses in
        ' rising order; KBflag marks the entries not yet taken.
        For K = 1 To Nbound     '整理後の節点番号の若い順に並べる
            NX = 0
            For J = 1 To Nbound
                If KBflag(J) > 0 Then
                    If NX = 0 Then
                        KR = J
                        KB = Kcomp(Nrest(J))
                        NX = 1
                    ElseIf Kcomp(Nrest(J)) < KB Then
                        KR = J
                        KB = Kcomp(Nrest(J))
                    End If
                End If
            Next J
            KB = Ndim * (KB - 1)
            For J = 1 To Ndim
                If Jdirect(KR, J) <> 0 Then
                    KI = KI + 1
                    KBfix(KI) = KB + J
                    VBfix(KI) = Vdirect(KR, J)
                End If
            Next J
            KBflag(KR) = 0
        Next K

        ReDim Lcomp(Nall)
        For I = 1 To Nall
            Lcomp(I) = 1
        Next I

        Neff = 0
        ' Only zero-valued fixes leave the system now. Example: Nall=300 with 12 such components
        ' gives Neff=288. With Kboundfree non-zero nothing is removed and Neff equals Nall.
        If Kboundfree = 0 Then
            For I = 1 To NBvar
                If VBfix(I) = 0.0# Then
                    Neff = Neff + 1
                    Lcomp(KBfix(I)) = 0
                End If
            Next I
        End If
        Neff = (Nall - Neff)
        ReDim TfD(Neff)

        'Lcomp()の計算
        KI = 0
        ' Consecutive numbering in address order, so equation numbers rise with the renumbered
        ' node index.
        For I = 1 To Nall
            If Lcomp(I) > 0 Then
                KI = KI + 1
                Lcomp(I) = KI
            End If
        Next I

        If KindElem = 0 Then
            Call TrSet(Tr)
        End If

        '時間メッシュの設定
        If KAnal = 0 Then
            Call RoundPrep2(KindTime, NbTime, DTime)    '時間メッシュの計算
        End If

        ' Three-point Gauss-Legendre rule: points ±√0.6 and 0, weights 5/9, 8/9, 5/9.
        PosGaus(3) = 0.7745967#    'ガウス積分ポイント
        PosGaus(1) = -PosGaus(3)
        PosGaus(2) = 0.0#
        WeightG(1) = 0.5555556#    'ガウス積分ウェイト
        WeightG(3) = WeightG(1)
        WeightG(2) = 0.8888889#
    End Sub

    ''' <summary>
    ''' Removes every non-zero prescribed component from the stiffness after the static solve, one
    ''' MatReduct call each, shrinking Neff and NumEff. MmatSet and CmatSet run afterwards, so mass
    ''' and damping are built directly in the reduced numbering. Nothing happens unless Kboundfree
    ''' is 0.
    ''' </summary>
    Private Sub InitialSet1()
        '＜機能＞    強制変位のある自由度を行列から除く
        'Kboundfree=0のとき
        '           NBvar,VBfix(),KBfix()
        '           Npoint,Ndim,
        Dim I, J, KA, NS As Integer
        '境界条件が固定の場合
        If Kboundfree = 0 Then
            NS = 0
            For I = 1 To NBvar
                If VBfix(I) <> 0.0# Then
                    J = KBfix(I)
                    ' KBfix holds a full address, and MatReduct reads its current equation number
                    ' from Lcomp, which earlier calls have already shifted down.
                    Call MatReduct(J, Neff, NumEff)
                    NS = NS + 1
                End If
            Next I
            ' After any removal all Nall addresses are renumbered consecutively.
            If NS > 0 Then  'Lcomp()の再設定を実行
                NS = 0
                For I = 1 To Npoint
                    KA = Ndim * (I - 1)
                    For J = 1 To Ndim
                        KA = KA + 1
                        If Lcomp(KA) > 0 Then
                            NS = NS + 1
                            Lcomp(KA) = NS
                        End If
                    Next J
                Next I
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flags equations for the dynamic loop. With acceleration input KAccSet marks the driven
    ''' components; in the periodic analysis KDispSet marks them too, because LoadVibSet2 writes
    ''' their displacement and velocity. In the periodic analysis KcheckP marks every free component
    ''' of each element containing an input node, keeping them out of the convergence measure in
    ''' DispCheck.
    ''' </summary>
    Private Sub InitialSet2()
        '＜機能＞    動解析作成
        '入力＞     KindLvib,NPvib,KPvib(),JLoadVib(,),Ndim,KAnal,Nelem,NNelem(,)
        '出力＞     KAccSet(),KDispSet(),KcheckP()
        Dim I, J, K, JE, KB, K3, IC, KE, KV, NA As Integer
        ReDim KAccSet(Norder), KDispSet(Norder)

        If KindElem = 0 Then NA = 20

        If KindLvib = 1 Then  '加速度を定める端点とその成分
            For I = 1 To NPvib
                JE = Ndim * (Kcomp(KPvib(I)) - 1)
                For J = 1 To Ndim
                    If JLoadVib(I, J) > 0 Then
                        KB = Lcomp(JE + J)
                        If KB > 0 Then
                            KAccSet(KB) = 1
                            If KAnal = 1 Then
                                KDispSet(KB) = 1
                            End If
                        End If
                    End If
                Next J
            Next I
        End If

        If KAnal = 1 Then
            ReDim KcheckP(Norder)
            '＜入力されている節点を含む要素の節点＞
            If KindLvib = 1 Then
                For I = 1 To NPvib
                    For J = 1 To Ndim
                        If JLoadVib(I, J) > 0 Then
                            ' Scans all elements for every loaded component, so the cost grows
                            ' with NPvib·Ndim·Nelem.
                            For K = 1 To Nelem
                                K3 = 0
                                For IC = 1 To NA
                                    If NNelem(K, IC) = KPvib(I) Then
                                        K3 = 1
                                        Exit For
                                    End If
                                Next IC
                                If K3 > 0 Then
                                    For KE = 1 To NA
                                        KV = Ndim * (Kcomp(NNelem(K, KE)) - 1)
                                        For IC = 1 To Ndim
                                            KB = Lcomp(KV + IC)
                                            If KB > 0 Then KcheckP(KB) = 1
                                        Next IC
                                    Next KE
                                End If
                            Next K
                        End If
                    Next J
                Next I
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the skyline profile row by row in renumbered node order. For node KR it finds the
    ''' lowest renumbered node KD sharing an element, a spring or a damper with it, and K3, the first equation
    ''' number from KD onwards. Each free equation K of KR then stores K-K3+1 entries. Example: if
    ''' K3 = 4 and K = 10, column 10 holds rows 4..10 and Idiag(10) = Idiag(9) + 7. Idiag grows
    ''' cumulatively only because Lcomp numbers rise with KR.
    ''' </summary>
    Private Sub InitialSet2S(ByVal mb As Integer)
        '＜機能＞    マトリックス作成でスカイライン法用
        Dim I, J, J1, K, K1, K2, K3, KR, KV, KD As Integer
        Dim KS, NA, NX As Integer
        Dim M As String
        ' M1(K)=1 marks renumbered nodes K <= KR that share an element, spring or damper with node
        ' KR; only the first KR entries are cleared per row because only they are read.
        Dim M1(Npoint) As Integer
        Dim rm11 As Single
        Dim rm12 As Single
        ReDim Idiag(Neff)
        If KindElem = 0 Then NA = 20

        K2 = 0   '累計番号
        For KR = 1 To Npoint    '最大行数
            ' A node with every component removed gets no column.
            NX = 0
            KV = Ndim * (KR - 1)
            For J = 1 To Ndim
                If Lcomp(KV + J) > 0 Then
                    NX = 1
                    Exit For
                End If
            Next J

            '行列の内容を検索
            If NX > 0 Then
                For J1 = 1 To KR
                    M1(J1) = 0
                Next J1

                ' KRcomp turns the renumbered index back into the original node number used in
                ' NNelem, KPspring and KPdamp.
                KV = KRcomp(KR)   '本来の番号
                For K1 = 1 To Nelem
                    NX = 0
                    For J1 = 1 To NA
                        If NNelem(K1, J1) = KV Then
                            NX = 1
                            Exit For
                        End If
                    Next J1
                    If NX > 0 Then   '行列の内容の節点を関連要素から探す。
                        For J1 = 1 To NA
                            K = Kcomp(NNelem(K1, J1))
                            If K <= KR Then M1(K) = 1
                        Next J1
                    End If
                Next K1

                'ばね要素とダンパーから検索
                If Nspring + Ndamp > 0 Then
                    ' A spring or damper whose second node is 0 couples to nothing here.
                    For J1 = 1 To Nspring + Ndamp  '取り出し
                        If J1 <= Nspring Then I = KPspring(J1, 1) : J = KPspring(J1, 2) Else I = KPdamp(J1 - Nspring, 1) : J = KPdamp(J1 - Nspring, 2)
                        If I = KV Then
                            If J > 0 Then
                                K = Kcomp(J)
                                If K <= KR Then M1(K) = 1
                            End If
                        ElseIf J = KV Then
                            K = Kcomp(I)
                            If K <= KR Then M1(K) = 1
                        End If
                    Next J1
                End If

                '＜検索＞
                KD = 0
                For J1 = 1 To KR
                    If M1(J1) > 0 Then
                        KD = J1
                        Exit For
                    End If
                Next J1

                ' If the lowest coupled node has no free component, the first free equation of a
                ' later node up to KR is taken.
                K3 = 0
                For K = KD To KR   '行列の内容として最初に現れる節点
                    KV = Ndim * (K - 1)
                    For J1 = 1 To Ndim
                        If Lcomp(KV + J1) > 0 Then
                            K3 = Lcomp(KV + J1)
                            Exit For
                        End If
                    Next J1
                    If K3 > 0 Then Exit For
                Next K
                KV = Ndim * (KR - 1)
                For J = 1 To Ndim        'KR番目の節点に対し
                    K = Lcomp(KV + J)
                    If K > 0 Then        '行列の変数を検索
                        ' Example: node KR has equations 10, 11, 12 and K3=4, so its columns get
                        ' 7, 8 and 9 entries, each one longer because it also reaches the node's
                        ' earlier components.
                        KS = K - K3 + 1
                        K2 = K2 + KS     '累計番号の計算
                        Idiag(K) = K2
                    End If
                Next J
            End If        'if nx>0の場合オワリ
        Next KR

        NumEff = K2    '保存インデックス数の確定

        rm11 = 1000.0F * FreeMemoryGet()     '空きメモリーを計算
        ' Estimate of the memory the skyline arrays need, with a 5 percent margin; if it exceeds
        ' the figure derived from FreeMemoryGet the program stops.
        rm12 = 16.0# * NumEff * 1.05
        If rm12 > rm11 Then
            ' Rounds up to one decimal in units of 1e9 for the message: 2.3e8 becomes 0.3.
            rm12 = (Int(rm12 / 100000000) + 1) / 10
            M = "バンド幅が大き過ぎるため、配列変数のメモリーが足りません！" & vbCrLf
            M = M & "スカイライン法で必要な空きメモリー容量は約" & Str(rm12) & "ＧＢです。"
            MsgBox(M, , "メモリー不足")
            End
        End If

        '＜配列の再定義＞
        ReDim Tk(NumEff)
        ReDim RKmatb(NumEff)
    End Sub

    ''' <summary>
    ''' Builds the static load vector in TfD; FLoadSet assigns and runs first, and the other loaders
    ''' add on top.
    ''' </summary>
    Private Sub InitialLoad()
        '<機能>     静荷重による入力荷重ベクトルTfD()の作成

        '<入力荷重ベクトルの作成>
        '<入力>           Nforce,KPforce(),Force(,)   　荷重データ
        '                Lcomp(),Ndim
        If Nforce > 0 Then Call FLoadSet()

        '座標位置荷重
        If NforceA > 0 Then Call FALoadSet()

        If Nsurf > 0 Then Call HLoadSet()

        '＜自重・遠心力による節点荷重の作成＞
        If KindGrav > 0 Or KindRevF > 0 Then Call GLoadSet()
    End Sub

    ''' <summary>
    ''' Reads row itime of FLvibTime into FLoadVib. Column K counts only the loaded components, node
    ''' by node and X, Y, Z, so FLvibTime is a packed table in that order. Past the last row kh
    ''' becomes 1 and FLoadVib keeps its previous values.
    ''' </summary>
    Private Sub LoadVibNew(ByRef kh As Integer, ByRef itime As Integer)
        '＜機能＞    振動荷重データの取出し
        '＜入力＞   NvibTime,
        '          itime     現在の新時刻のメッシュ番号
        '＜出力＞   kh        0...データあり, 1...データ無し
        '          itime     itime+1
        '          FLoadvib(,)           今時間ステップの振動荷重
        Dim I, J, K As Integer

        kh = 0
        If itime <= NvibTime Then
            K = 0
            For I = 1 To NPvib
                For J = 1 To Ndim
                    If JLoadVib(I, J) > 0 Then
                        K = K + 1
                        FLoadVib(I, J) = FLvibTime(itime, K)
                    End If
                Next J
            Next I
            itime = itime + 1   'itime:次の振動データのある時間メッシュの番号
        Else
            kh = 1
        End If
    End Sub

    ''' <summary>
    ''' Applies the time-varying input for step istep, as loads in TfD when kind is 0 or as
    ''' accelerations in Accel2 when kind is 1. kh=0 interpolates linearly between the previous
    ''' sample FLoadVibI and the next sample FLoadVib. kh=1 uses FLoadVib as it stands and then
    ''' becomes -1, and kh=-1 switches the input off for good.
    ''' </summary>
    Private Sub LoadVibSet(ByRef kh As Integer, ByVal kind As Integer, ByVal istep As Integer, ByVal nstepb As Integer)
        '＜機能＞    加速度、または節点荷重として振動荷重をセット
        '＜入力＞    kh=0      FLoadVibI()とFLoadVib()の間を補間
        '           NPvib,KPvib(),JLoadVib(,),Kcomp(),Ndim,
        '           Lcomp(),
        '＜出力＞    kh=-2     荷重無し時間
        '           kh=-1     今ステップの分でオワリ
        '           TfD()
        Dim I, J, K, [IF] As Integer
        Dim f1, f2, ff As Single

        If kh >= 0 Then
            ' Example: nstepb=4, istep=6 gives f2=0.5 and f1=0.5, halfway between the samples.
            If kh = 0 Then  '荷重の線型補間係数を設定
                f1 = istep Mod nstepb
                f2 = f1 / nstepb
                f1 = 1.0# - f2
            End If
            For I = 1 To NPvib
                J = Ndim * (Kcomp(KPvib(I)) - 1)
                For K = 1 To Ndim
                    If JLoadVib(I, K) > 0 Then
                        If kh = 0 Then
                            ff = f1 * FLoadVibI(I, K) + f2 * FLoadVib(I, K)
                        Else
                            ff = FLoadVib(I, K)
                        End If
                        FLoadVibX(I, K) = ff
                        [IF] = Lcomp(J + K)
                        If [IF] > 0 Then
                            If kind = 0 Then
                                TfD([IF]) = ff
                            Else
                                Accel2([IF]) = ff
                            End If
                        End If
                    End If
                Next K
            Next I
            If kh = 1 Then kh = -1  '荷重のある時間の最終点なら次は荷重無し時間
        Else
            ' Clearing KAccSet frees the driven equations and KVibOff stops AccelCalc from pinning
            ' them, so after the input ends they respond like any other equation.
            If kind = 1 Then
                For I = 1 To Norder
                    KAccSet(I) = 0
                Next I
            End If
            kh = -2
            KVibOff = 1   '以降荷重無し時間
        End If
    End Sub

    ''' <summary>
    ''' Applies a sine input at step istep of one cycle: amplitude DataFreq(KS,1), phase
    ''' DataFreq(KS,2) in degrees, angle 2π·istep/NdivCyc. For acceleration input the matching
    ''' velocity -A·cos/ω and displacement -A·sin/ω² are set too, the integrals of A·sin with no
    ''' offset. Example: istep=NdivCyc/4 and phase 0 give Ft=A and Disp2=-A/ω².
    ''' </summary>
    Private Sub LoadVibSet2(ByVal kind As Integer, ByVal istep As Integer)
        '<機能>     加速度、または節点荷重として正弦波の振動荷重をセット
        '           KAnal=1の場合
        '<入力>    
        '           NPvib,KPvib(),JLoadVib(,),Kcomp(),Ndim,
        '           Lcomp(),
        Dim I, J, K, [IF], KS As Integer
        Dim AY, Ft, Ss, Cs, Ang, TRAD As Single
        Const TPIX As Single = 6.283185     ' ＊＊＊＊＊　円周率パイ＊２の定数

        AY = TPIX * FreqLVib
        ' istep = NdivCyc is the same angle as 0, so the cycle wraps to its start.
        If istep >= NdivCyc Then
            Ang = 0.0#
        Else
            Ang = TPIX * istep / NdivCyc
        End If
        TRAD = 0.017453294F   ' ＊＊＊＊＊　角度をラジアンへの変換係数

        KS = 0
        For I = 1 To NPvib
            J = Ndim * (Kcomp(KPvib(I)) - 1)
            For K = 1 To Ndim
                If JLoadVib(I, K) > 0 Then
                    KS = KS + 1
                    Ss = Math.Sin(Ang + TRAD * DataFreq(KS, 2))
                    Cs = Math.Cos(Ang + TRAD * DataFreq(KS, 2))
                    Ft = DataFreq(KS, 1) * Ss
                    FLoadVibX(I, K) = Ft
                    [IF] = Lcomp(J + K)
                    If [IF] > 0 Then
                        If kind = 0 Then
                            TfD([IF]) = Ft
                        Else
                            Accel2([IF]) = Ft
                            Vel2([IF]) = -DataFreq(KS, 1) * Cs / AY
                            Disp2([IF]) = -Ft / (AY * AY)
                        End If
                    End If
                End If
            Next K
        Next I
    End Sub

    ''' <summary>
    ''' Records the largest diagonal values of M, K and C for the header that ResFile1U writes, so
    ''' it must run after MmatSet and CmatSet and before ResFile1U. Off-diagonal entries are not
    ''' examined.
    ''' </summary>
    Private Sub MatMaxCalc()
        '<機能>     行列要素の最大値を求める
        '<入力>    Norder,RMmatrix(),RKmatb(),KindVEqua,Cmatb()
        Dim I, K As Integer

        For I = 1 To Norder
            K = Idiag(I)
            If RMmatrix(I) > RMmax Then RMmax = RMmatrix(I)
            If RKmatb(K) > RKmax Then RKmax = RKmatb(K)
        Next I

        If KindVEqua > 0 Then
            For I = 1 To Norder
                K = Idiag(I)
                If Cmatb(K) > Cmax Then Cmax = Cmatb(K)
            Next I
        End If
    End Sub

    ''' <summary>
    ''' Deletes equation IR=Lcomp(i) from the skyline matrix RKmatb while keeping Idiag consistent.
    ''' First every larger equation number drops by one. Then row IR is cut from each later column
    ''' within Mband, from the rightmost column leftwards, so positions in columns not yet handled
    ''' stay valid. Finally column IR itself, JH entries, is removed and later columns move down one
    ''' index. Tk and Cmatb are not changed.
    ''' </summary>
    Private Sub MatReduct(ByVal i As Integer, ByRef nx As Integer, ByRef num As Integer)
        '＜機能＞    強制変位の考慮を行い行列寸法縮小
        '＜入力＞    Lcomp(),
        '           i        強制変位を与える変数番号
        '           nx      縮小前の行列のオーダー = Neff
        '           num      縮小前のKの要素数 = NumEff
        '＜出力＞   Lcomp()  縮小のため再設定
        '           nx      nx-1
        '           num      縮小後のKの要素数
        '           RKmatb(),Idiag()
        Dim IC, J, IR, NZ, KI, KA, KB, JH As Integer

        IR = Lcomp(i)
        For IC = 1 To Nall
            If Lcomp(IC) > IR Then Lcomp(IC) = Lcomp(IC) - 1  '再設定
        Next IC
        Lcomp(i) = 0   '変数番号ｉを未使用に設定


        '上三角行列のIR行目の要素を詰める
        KA = IR + Mband - 1   '上三角行列の最大列数
        If KA > nx Then KA = nx
        For IC = KA To (IR + 1) Step -1    '列数でステップ
            J = IC - IR   'J:上三角の列で行を指定する場合の行数
            NZ = Idiag(IC) - J       'NZ:列ICのIR行目要素の配列番号
            'NZの要素がスカイライン内にあればRKmatbを詰める
            If NZ > Idiag(IC - 1) Then
                ' Cutting one entry shifts every later entry left by one and moves the diagonal of
                ' column IC and of all later columns one place down.
                KB = NZ + 1
                For KI = KB To num
                    J = KI - 1   '1段落ちる
                    RKmatb(J) = RKmatb(KI)
                Next KI
                RKmatb(num) = 0.0#  '最終列の最終行を空き空間に
                num = (num - 1)   'バンド配列RKmatb()の長さ

                For KI = IC To nx
                    Idiag(KI) = Idiag(KI) - 1  '列KIの対角要素が１だけずれる。
                Next KI
            End If
        Next IC

        'IR列目の成分を詰める
        JH = Idiag(IR) - Idiag(IR - 1)   'JH:IR列目の要素数
        ' Example: Idiag(IR-1)=10, Idiag(IR)=14 gives JH=4; every later entry moves four places
        ' left, and column IR+1 takes index IR with its diagonal position reduced by 4.
        If IR < nx Then
            KB = Idiag(IR) + 1
            For KI = KB To num
                J = KI - JH
                RKmatb(J) = RKmatb(KI)
            Next KI

            For KI = (IR + 1) To nx  '列の対角要素配列番号を１列詰める
                Idiag(KI - 1) = Idiag(KI) - JH
            Next KI
        End If
        ' The freed tail is zeroed so stale values cannot be read as skyline entries.
        For J = 1 To JH  '後ろを詰めたのでRKmatbの後部に空き
            RKmatb(num - J + 1) = 0.0#
        Next J
        nx = (nx - 1)   '行列の寸法を１段小さく
        num = (num - JH)   'Ｋ行列データ数を小さく
    End Sub

    ''' <summary>
    ''' Places the diagonal masses by equation number. KK moves on only for free components in
    ''' original node order, so RMmatrix is read as a packed list in that walk; it must run after
    ''' InitialSet1 so the numbering is final.
    ''' </summary>
    Private Sub MmatSet()
        '＜機能＞    質量マトリックスＭを作成する
        '＜入力＞    Npoint,Ndim,Kcomp(),Lcomp(),RMmatrix()
        '<出力>     RMmatb()
        Dim J, JE, K, KK, KE As Integer

        ReDim RMmatb(Norder)

        KK = 0
        For K = 1 To Npoint
            JE = Ndim * (Kcomp(K) - 1)
            For J = 1 To Ndim
                JE = JE + 1
                KE = Lcomp(JE)
                If KE > 0 Then
                    KK = KK + 1
                    RMmatb(KE) = RMmatrix(KK)
                End If
            Next J
        Next K
    End Sub

    ''' <summary>
    ''' Shifts the state of the finished step into the previous-step arrays and clears the current
    ''' ones. Because Accel2 is cleared, LoadVibSet or LoadVibSet2 must write the input acceleration
    ''' again on every step.
    ''' </summary>
    Private Sub NewStep(ByVal nx As Integer)
        '＜機能＞    計算が終わった時刻での加速度,変位,速度を次の計算のために初期化
        '＜入力＞    Nx         行列の寸法
        '           Accel2()    計算で求められた今時刻での加速度
        '           Disp2()     今時刻での変位
        '           Vel2()      今時刻の速度
        Dim I As Integer

        For I = 1 To nx
            Accel1(I) = Accel2(I)
            Disp1(I) = Disp2(I)
            Vel1(I) = Vel2(I)
            '計算中の値を零に
            Accel2(I) = 0.0#
            Disp2(I) = 0.0#
            Vel2(I) = 0.0#
        Next I
    End Sub

    ''' <summary>
    ''' Shows the estimated remaining time, b1·rmesh/crate seconds. Example: 0.5 s per step, 200
    ''' steps left and crate 1 give 100 s, shown by TimConv as 0h 1min 41s.
    ''' </summary>
    Private Sub ReqTime(ByVal crate As Single, ByVal rmesh As Single, ByVal b1 As Single)
        '＜機能＞    残り計算時間
        '＜入力＞    crate      時刻値計算での繰返し数
        '            rmesh      残り時間メッシュ数
        '            b1         今の時間メッシュの計算終了のためかかった秒数
        '＜出力＞    残り時間
        Dim gP As System.Drawing.Graphics
        Dim fnt As New System.Drawing.Font("ＭＳ ゴシック", 9)
        Dim CS, rtime As String
        Dim TA1 As Single     '残り時間の秒数

        gP = PictureBox2.CreateGraphics()    'グラフィックスオブジェクトの取得
        rtime = ""
        ' A negative lap means the clock passed midnight, so one day of seconds is added.
        If b1 < 0.0# Then b1 = b1 + 86400     '日またぎ対策
        TA1 = b1 * rmesh / crate

        TimConv(rtime, TA1)
        CS = "残り " & rtime
        gP.Clear(System.Drawing.Color.White)
        gP.DrawString(CS, fnt, System.Drawing.Brushes.Black, 1, 1)
        gP.Dispose() : fnt.Dispose()
    End Sub

    ''' <summary>
    ''' Creates the result file Fy, replacing any existing file, and writes the header: analysis
    ''' type, static load flag, time or cycle parameters, equation count, half bandwidth, skyline
    ''' length and the matrix maxima. It must follow InitialSet1 and MatMaxCalc so the reduced
    ''' counts and the maxima are printed.
    ''' </summary>
    Private Sub ResFile1U(ByVal mb As Integer)
        '＜機能＞    結果ファイルの作成（その１−スカイライン法）
        '           入力データファイル名等の出力
        '＜入力＞    Fy,Fm,KAnal,
        Dim CDL, CS, CC As String

        SwK = New System.IO.StreamWriter(Fy)

        If KindVEqua = 0 Then
            CDL = "ＭＫ型"
        Else
            CDL = "ＭＣＫ型"
        End If
        CS = "＜＜" & CDL & "3D振動応答解析の結果＞＞"
        SwK.WriteLine(CS)

        SwK.WriteLine(Title)    'タイトル
        CS = "［入力ﾃﾞｰﾀﾌｧｲﾙ］," & Fm   '入力データファイル名の書込
        SwK.WriteLine(CS)

        If KAnal = 0 Then
            CS = "一般応答"
        Else
            CS = "周波数応答"
        End If
        CS = "解析種類：" & CS   '解析種類の書込
        SwK.WriteLine(CS)

        If KindSLoad = 0 Then
            SwK.WriteLine("静荷重なし")
        Else
            SwK.WriteLine("静荷重有り")
        End If

        '＜入力計算条件＞
        CS = "＜パラメーター条件＞"
        SwK.WriteLine(CS)
        If KAnal = 0 Then
            CS = "計算打切り時間," & Str(TimeMax)
            SwK.WriteLine(CS)
            CS = "計算時間間隔," & Str(DTime)
            SwK.WriteLine(CS)
            CS = "振動外力時間間隔の倍率," & Str(NstepF)  '固定時刻増分の場合
            SwK.WriteLine(CS)
            CS = "出力時間間隔の倍率," & Str(Nstep)
            SwK.WriteLine(CS)
        Else
            CS = "最大繰返し数," & Str(NKmax)
            SwK.WriteLine(CS)
            CS = "１周期分割数," & Str(NdivCyc)
            SwK.WriteLine(CS)
            CS = "収束判定誤差比率," & Str(EpsCalc)
            SwK.WriteLine(CS)
        End If


        CDL = "-------------------------------------------------------"
        SwK.WriteLine(CDL)
        SwK.WriteLine("＊＊＊ 計算結果（スカイライン法） ＊＊＊")
        CC = "計算マトリックスの変数個数、ハーフバンド幅、保存インデックス数（"
        If KindVEqua = 0 Then
            CC = CC & "２個）"
        Else
            CC = CC & "３個）"
        End If
        SwK.WriteLine(CC)
        CS = "   " & Str(Neff) & ",   " & Str(mb) & ",   " & Str(NumEff)
        SwK.WriteLine(CS)
        CS = "Ｍ行列要素の最大値," & Str(RMmax)
        SwK.WriteLine(CS)
        If KindVEqua > 0 Then
            CS = "Ｃ行列要素の最大値," & Str(Cmax)
            SwK.WriteLine(CS)
        End If
        CS = "Ｋ行列要素の最大値," & Str(RKmax)
        SwK.WriteLine(CS)
    End Sub

    ''' <summary>
    ''' Writes one output step: input values, nodal displacements, and averaged nodal stresses with
    ''' principal, shear and Mises values, while updating the running maxima. TD is the time in the
    ''' transient analysis and the angle 360·istep/NdivCyc in the periodic one. kh=-2 means the
    ''' input has ended, so no input rows are printed.
    ''' </summary>
    Private Sub ResFile2(ByVal kh As Integer, ByVal istep As Integer)
        '<機能>    ステップごとの結果出力
        '<入力>
        Dim I, J, K, JK, JR, JC, IC, MX As Integer
        Dim CQ, CQ1, CDL As String
        Dim SX, SY, SZ, STXY, STYZ, STZX, STT As Single
        Dim SM1, SM2, TMAXS, SM, S1, TD As Single
        'ステップ毎（時刻tn毎）の文字列CQを作成した後書込む

        CDL = "-------------------------------------------------------"
        SwK.WriteLine(CDL)

        If KAnal = 0 Then
            CQ1 = "＜時間メッシュ番号、時間＞"
            CQ1 = CQ1 & "," & Str(istep) & "," & Str(TimeNew)

            SwK.WriteLine(CQ1)
            CQ = "時間、"
            TD = TimeNew
        Else
            CQ1 = "＜周期内メッシュ番号、角度、周期内時間＞"
            TD = 360.0# * istep / NdivCyc
            S1 = DTime * istep
            CQ1 = CQ1 & "," & Str(istep) & "," & Str(TD) & "," & Str(S1)

            SwK.WriteLine(CQ1)
            CQ = "角度、"
        End If

        SwK.WriteLine("＜振動外力データ＞")
        If kh > -2 Then
            If KindLvib = 0 Then
                CQ1 = CQ & "節点番号、X方向外力、Y方向外力、Z方向外力"
            Else
                CQ1 = CQ & "節点番号、X方向加速度、Y方向加速度、Z方向加速度"
            End If
            SwK.WriteLine(CQ1)

            For I = 1 To NPvib
                JR = KPvib(I)
                CQ1 = Str(TD) & ",  " & Str(JR)
                For J = 1 To 3
                    S1 = FLoadVibX(I, J)
                    CQ1 = CQ1 & ",  " & Str(S1)
                    If Math.Abs(S1) > Math.Abs(FLvibMax(J)) Then  '荷重の絶対値最大の更新
                        FLvibMax(J) = S1
                        KFLvibMax(J) = KPvib(I)
                        TFLvibMax(J) = TD
                    End If
                Next J
                SwK.WriteLine(CQ1)
            Next I
        Else
            SwK.WriteLine("  なし")
        End If

        CQ1 = CQ & "節点番号、δX、δY、δZ"
        SwK.WriteLine("＜変位データ＞")
        SwK.WriteLine(CQ1)

        For I = 1 To Npoint
            CQ1 = Str(TD) & ",  " & Str(I)

            J = Ndim * (I - 1)
            JC = Ndim * (Kcomp(I) - 1)
            For K = 1 To 3
                JK = J + K
                IC = JC + K
                ' The displacement is the static or prescribed part TfS plus the dynamic part. A
                ' removed component has Lcomp 0 and reads Disp2(0), which no routine writes, so
                ' only TfS counts for it.
                S1 = TfS(JK) + Disp2(Lcomp(IC))   '強制節点変位の項が無いとすれば、TfSは0
                CQ1 = CQ1 & ",  " & Str(S1)
                If Math.Abs(S1) > Math.Abs(DispMax(K)) Then  '変位の絶対値最大の更新
                    DispMax(K) = S1
                    KDispMax(K) = I
                    TDispMax(K) = TD
                End If
            Next K
            SwK.WriteLine(CQ1)
        Next I

        JC = 0
        ' JC forces the signed σmax and σmin maxima to be seeded by the first node at time zero,
        ' since these two are not compared by magnitude.
        If TimeNew = 0.0# Then JC = 1


        CQ1 = CQ & "節点番号、σx、σy、σz、τxy、τyz、τzx、"
        CQ1 = CQ1 & "σmax、σmin、τmax、σmises"
        SwK.WriteLine("＜応力データ＞")
        SwK.WriteLine(CQ1)

        For I = 1 To Npoint
            CQ1 = Str(TD) & ",  " & Str(I)
            ' Every node must belong to at least one element; otherwise the program stops with a
            ' message.
            If Nw(I) > 0 Then
                SX = Tp(I, 1) / Nw(I)
                SY = Tp(I, 2) / Nw(I)
                SZ = Tp(I, 3) / Nw(I)
                STXY = Tp(I, 4) / Nw(I)
                STYZ = Tp(I, 5) / Nw(I)
                STZX = Tp(I, 6) / Nw(I)
                Call StressMain(SX, SY, SZ, STXY, STYZ, STZX, SM1, SM2, TMAXS, SM)
            Else
                CQ1 = "節点" & Str(I) & " の応力を計算できません！"
                MsgBox(CQ1, , "計算エラー")
                End
            End If
            CQ1 = CQ1 & ",  " & Str(SX) & ",  " & Str(SY)
            CQ1 = CQ1 & ",  " & Str(SZ) & ",  " & Str(STXY)
            CQ1 = CQ1 & ",  " & Str(STYZ) & ",  " & Str(STZX)
            CQ1 = CQ1 & ",  " & Str(SM1) & ",  " & Str(SM2)
            CQ1 = CQ1 & ",  " & Str(TMAXS) & ",  " & Str(SM)
            SwK.WriteLine(CQ1)

            For MX = 1 To 10 '7,8番目は正負込みの最大、最小
                Select Case MX
                    Case 1
                        STT = SX
                    Case 2
                        STT = SY
                    Case 3
                        STT = SZ
                    Case 4
                        STT = STXY
                    Case 5
                        STT = STYZ
                    Case 6
                        STT = STZX
                    Case 7
                        If JC > 0 Or SM1 > StMax(7) Then
                            StMax(7) = SM1
                            KStMax(7) = I
                            TStMax(7) = TD
                        End If
                    Case 8
                        If JC > 0 Or SM2 < StMax(8) Then
                            StMax(8) = SM2
                            KStMax(8) = I
                            TStMax(8) = TD
                            JC = 0
                        End If
                    Case 9
                        STT = TMAXS
                    Case 10
                        STT = SM
                End Select
                ' All columns except 7 and 8 keep the value with the largest magnitude, with its
                ' sign.
                If MX <> 7 And MX <> 8 Then
                    If Math.Abs(STT) > Math.Abs(StMax(MX)) Then
                        StMax(MX) = STT
                        KStMax(MX) = I
                        TStMax(MX) = TD
                    End If
                End If
            Next MX
        Next I
    End Sub

    ''' <summary>
    ''' Writes the final maxima table. In the periodic analysis with iconv below 2 the output cycle
    ''' never ran, so only the convergence status is written. Rows are padded with spaces to columns
    ''' 10, 30 and 42, and the displacement and stress rows also go into CalcRes for the closing
    ''' message.
    ''' </summary>
    Private Sub ResFile3(ByVal iconv As Integer)
        '＜機能＞    最後のステップの結果出力
        '＜入力＞    FLvibMax(),KFLvibMax(),TFLvibMax()
        '           DispMax(),KDispMax(),TDispMax()
        '           StMax(),KStMax(),TStMax()
        Dim I, J As Integer
        Dim CDL, ib1 As String

        CDL = "-------------------------------------------------------"
        ib1 = "注）σmax、σminは正負込みの最大、最小。その他は絶対値の最大。"
        SwK.WriteLine(CDL)

        If KAnal = 1 And iconv < 2 Then
            If iconv = 0 Then
                SwK.WriteLine("収束なし")
            Else
                SwK.WriteLine("最終回に収束有り")
            End If
        Else
            SwK.WriteLine("＜最大値データ＞")
            SwK.WriteLine(ib1)
            CalcRes = "＜最大値データ＞" & Cr & ib1

            ib1 = "変数項目、  最大値、          節点番号、"
            If KAnal = 0 Then
                ib1 = ib1 & "   時間"
            Else
                ib1 = ib1 & "   周期内角度"
            End If
            SwK.WriteLine(ib1)
            CalcRes = CalcRes & Cr & ib1

            For I = 1 To 3    '最大荷重
                ' Input rows are written only for components whose maximum is non-zero.
                If FLvibMax(I) <> 0.0# Then
                    Select Case I
                        Case 1
                            ib1 = "Ｆvx"
                        Case 2
                            ib1 = "Ｆvy"
                        Case 3
                            ib1 = "Ｆvz"
                    End Select
                    ib1 = ib1 & ",  "
                    ib1 = ib1 & Space(10 - Len(ib1)) & Str(FLvibMax(I)) & ",  "
                    ib1 = ib1 & Space(30 - Len(ib1)) & Str(KFLvibMax(I)) & ",  "
                    ib1 = ib1 & Space(42 - Len(ib1)) & Str(TFLvibMax(I))
                    SwK.WriteLine(ib1)
                End If
            Next I

            For I = 1 To 3    '最大変位
                Select Case I
                    Case 1
                        ib1 = "δX"
                    Case 2
                        ib1 = "δY"
                    Case 3
                        ib1 = "δZ"
                End Select
                ib1 = ib1 & ",  "
                ib1 = ib1 & Space(10 - Len(ib1)) & Str(DispMax(I)) & ",  "
                ib1 = ib1 & Space(30 - Len(ib1)) & Str(KDispMax(I)) & ",  "
                ib1 = ib1 & Space(42 - Len(ib1)) & Str(TDispMax(I))
                SwK.WriteLine(ib1)
                CalcRes = CalcRes & Cr & ib1
            Next I

            For J = 1 To 10
                Select Case J
                    Case 1
                        ib1 = "σx"
                    Case 2
                        ib1 = "σy"
                    Case 3
                        ib1 = "σz"
                    Case 4
                        ib1 = "τxy"
                    Case 5
                        ib1 = "τyz"
                    Case 6
                        ib1 = "τzx"
                    Case 7
                        ib1 = "σmax"
                    Case 8
                        ib1 = "σmin"
                    Case 9
                        ib1 = "τmax"
                    Case 10
                        ib1 = "σmises"
                End Select
                ib1 = ib1 & ",  "
                ib1 = ib1 & Space(10 - Len(ib1)) & Str(StMax(J)) & ",  "
                ib1 = ib1 & Space(30 - Len(ib1)) & Str(KStMax(J)) & ",  "
                ib1 = ib1 & Space(42 - Len(ib1)) & Str(TStMax(J))
                SwK.WriteLine(ib1)
                CalcRes = CalcRes & Cr & ib1
            Next J
        End If
    End Sub

    ''' <summary>
    ''' Fixes equation k at ub in the current system. For every other equation within band mb it
    ''' moves Tk·ub to the right-hand side and zeros that coupling in Tk, then sets the diagonal to
    ''' 1 and TfD(k) to ub. The matrix stays symmetric and the solve returns ub for k. Tk and TfD
    ''' must be fully assembled first, and Solver1 must follow.
    ''' </summary>
    Private Sub RestCond(ByVal k As Integer, ByVal mb As Integer, ByVal nx As Integer, ByVal ub As Single)
        '＜機能＞    設定値を境界条件として与える。
        '<入力>    K       拘束条件のかかる変数番号
        '          Idiag(),TfD()
        '          UB        拘束条件としてＴfDに入る値
        '＜出力＞    TK(),TfD()
        Dim I, JC, NZ, NX1, N As Integer
        If k > 1 Then
            NX1 = (k - mb + 1)
            If NX1 < 1 Then NX1 = 1
            For I = NX1 To (k - 1)
                JC = k - I
                NZ = Idiag(k) - JC
                If NZ > Idiag(k - 1) Then
                    If ub <> 0.0# Then TfD(I) = TfD(I) - Tk(NZ) * ub
                    Tk(NZ) = 0.0#
                End If
            Next I
        End If

        ' Rows below k are stored in later columns: equation k+JC-1 holds row k at
        ' Idiag(k+JC-1)-JC+1.
        If k < nx Then
            N = mb
            If k + mb - 1 > nx Then N = nx - k + 1
            For JC = 2 To N
                NZ = Idiag(k + JC - 1) - JC + 1
                If NZ > Idiag(k + JC - 2) Then
                    If ub <> 0.0# Then
                        I = k + JC - 1
                        TfD(I) = TfD(I) - Tk(NZ) * ub
                    End If
                    Tk(NZ) = 0.0#
                End If
            Next JC
        End If

        Tk(Idiag(k)) = 1.0#
        TfD(k) = ub
    End Sub

    ''' <summary>
    ''' Factorizes Tk in place as L·D·Lᵀ, column by column. Each off-diagonal entry becomes (a_jk -
    ''' Σ L_pk·D_p·L_pj)/D_j and the diagonal becomes D_k = a_kk - Σ L_pk·D_p·L_pk, both summed over
    ''' rows p present in both columns. Column 1 needs no work. Solver2 then applies these factors
    ''' to TfD.
    ''' </summary>
    Private Sub Solver1(ByVal nx As Integer)
        '<機能>     解法（スカイライン法）．対象行列は正定値対称マトリックス
        '           修正コレスキー分解による方程式の解法（処理１）
        '<入力>
        Dim gP As System.Drawing.Graphics
        Dim fnt As System.Drawing.Font
        Dim bsh As System.Drawing.Brush
        Dim CS, T1 As String
        Dim DD As Double
        Dim J, K, IC, JC, KB, NK, NL, NST, KST, KP, KPS, JM, J3, JF, KW, IW As Integer

        gP = PictureBox1.CreateGraphics()    'グラフィックスオブジェクトの取得
        fnt = New System.Drawing.Font("ＭＳ ゴシック", 9)
        bsh = New System.Drawing.SolidBrush(System.Drawing.Color.Black) '塗りつぶし色

        T1 = ""
        CS = "ｿﾙﾊﾞｰ1 計算中   "
        Call TimCal(1, T1)
        CS = CS & T1
        gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
        gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
        Application.DoEvents()

        IC = 0
        For K = 2 To nx
            KB = Idiag(K) - K    'K列1行目から対角要素までに必要な段数−1
            NK = Idiag(K - 1) - KB + 1  'K列の先頭要素の行数
            For J = NK To K    '下三角行列成分をＫＪとする
                DD = 0.0#
                JC = Idiag(J) - J    'J列1行目から対角要素までに必要な段数−1
                NL = 1
                If J > 1 Then NL = Idiag(J - 1) - JC + 1    'J列の先頭要素の行数
                ' The sum covers only rows stored in both column K and column J, from the later of
                ' their first rows up to J-1.
                NST = NK      '開始行は大きい方に揃える
                If NL > NK Then NST = NL
                KP = KB + J
                JM = J - 1
                For KPS = NST To JM
                    If NST <= JM Then
                        KST = KB + KPS
                        J3 = Idiag(KPS)
                        JF = JC + KPS
                        DD = DD + Tk(KST) * Tk(J3) * Tk(JF)
                    End If
                Next KPS
                If J = K Then
                    KW = KB + K
                    Tk(KW) = Tk(KW) - DD
                Else
                    IW = Idiag(J)
                    Tk(KP) = (Tk(KP) - DD) / Tk(IW)
                End If
            Next J
            ' The window is refreshed once every 1000 columns.
            If IC < 999 Then
                IC = IC + 1
            Else
                Application.DoEvents()
                IC = 0
            End If
        Next K
        gP.Dispose() : fnt.Dispose() : bsh.Dispose()
    End Sub

    ''' <summary>
    ''' Solves with the factors from Solver1, overwriting TfD: forward substitution with the unit
    ''' lower factor, division by each diagonal D, then back substitution. A pivot of zero or below
    ''' stops the program, so the effective matrix must stay positive definite.
    ''' </summary>
    Private Sub Solver2(ByVal mh As Integer, ByVal nx As Integer)
        '＜機能＞     解法（スカイライン法）．対象行列は正定値対称マトリックス
        '           前進代入と後退代入による方程式の解法（処理２）
        '<入力>
        Dim gP As System.Drawing.Graphics
        Dim fnt As System.Drawing.Font
        Dim bsh As System.Drawing.Brush
        Dim CS, T1 As String
        Dim T, TKS, PIVOT As Double
        Dim J, K, JA, B1, J1, J2, JS, T0 As Integer

        gP = PictureBox1.CreateGraphics()    'グラフィックスオブジェクトを作成
        fnt = New System.Drawing.Font("ＭＳ ゴシック", 9)
        bsh = New System.Drawing.SolidBrush(System.Drawing.Color.Black) '塗りつぶし色

        T1 = ""
        CS = "ｿﾙﾊﾞｰ2 計算中   "
        Call TimCal(1, T1)
        CS = CS & T1
        gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
        gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
        Application.DoEvents()
        '前進代入
        For K = 2 To nx
            TKS = 0.0#
            B1 = Idiag(K) - K
            J1 = Idiag(K - 1) - B1 + 1
            J2 = K - 1
            ' J1 = K means column K holds only its diagonal, so nothing is subtracted.
            If J1 <> K Then
                For J = J1 To J2
                    T = Tk(B1 + J) * TfD(J)
                    TKS = TKS + T
                Next J
            End If
            TfD(K) = TfD(K) - TKS
        Next K
        For K = 1 To nx
            '対角要素をピボットにする
            JS = Idiag(K)
            PIVOT = Tk(JS)
            If PIVOT <= 0.0# Then
                CS = "ｿﾙﾊﾞｰ2でﾋﾟﾎﾞｯﾄが0以下になりました！"
                MsgBox(CS, , "計算エラー")
                End
            End If
            TfD(K) = TfD(K) / PIVOT
        Next K
        '後退代入
        For JA = (nx - 1) To 1 Step -1
            J1 = JA + 1
            J2 = J1 + mh - 1    'ハーフバンド内の列数の最大値
            If J2 > nx Then J2 = nx      '行列の寸法の終わるところまで
            TKS = 0.0#
            For K = J1 To J2
                T = Idiag(K - 1) - Idiag(K)    'K列の先頭および、対角要素の関係
                ' T+K+1 is the first row stored in column K. Example: Idiag(K-1)=20, Idiag(K)=24,
                ' K=10 gives T=-4 and first row 7, so rows JA from 7 upward contribute.
                If T + K + 1 <= JA Then   'スカイライン内の要素のみ参照
                    T0 = Idiag(K) - K + JA
                    TKS = TKS + Tk(T0) * TfD(K)
                End If
            Next K
            TfD(JA) = TfD(JA) - TKS
        Next JA
        gP.Dispose() : fnt.Dispose() : bsh.Dispose()
    End Sub

    ''' <summary>
    ''' Adds springs to Tk and their loads to TfD, after element assembly and before Tk is copied
    ''' into RKmatb. A spring to ground subtracts Cspring(I,K) from the diagonal of each free
    ''' component and adds Fspring(I,K) to the load. A two-node spring spreads Cspring(I,1) and
    ''' Fspring(I,1) along Tc from CosCalc2. It subtracts Cspring·Tc(a)·Tc(b) from each node's
    ''' block, adds it to the coupling block, and loads the first node with + and the second with -.
    ''' </summary>
    Private Sub SpringSet()
        '＜機能＞    ばね要素マトリックスのセット
        '＜入力＞    Nspring,KPspring(,),Kcomp(),Ndim,Cspring(,),
        '           Fspring(,),Xdata(),Ydata(),Zdata(),Lcomp()
        '＜出力＞    TK(),TfD()
        Dim I, J, K, [IF], [IS], IT, IW, KI, KJ, ID, IT1, J1 As Integer
        Dim s As Single
        Dim Tc(3), Fs(3), Rs(3), Ps(3), Tj(3) As Single

        For I = 1 To Nspring
            If KPspring(I, 2) = 0 Then    '2個目の節点が０の時は、１個目の節点にグランドから
                J = Ndim * (Kcomp(KPspring(I, 1)) - 1)
                For K = 1 To 3
                    J = J + 1
                    If Lcomp(J) > 0 Then
                        'ばね定数と荷重ベクトルを加える
                        [IF] = Idiag(Lcomp(J))
                        Tk([IF]) = Tk([IF]) - Cspring(I, K)
                        TfD(Lcomp(J)) = TfD(Lcomp(J)) + Fspring(I, K)
                    End If
                Next K
            Else
                [IS] = KPspring(I, 1)    '前の節点
                IT = KPspring(I, 2)    '後の節点
                Ps(1) = Xdata([IS])
                Ps(2) = Ydata([IS])
                Ps(3) = Zdata([IS])
                Tj(1) = Xdata(IT)
                Tj(2) = Ydata(IT)
                Tj(3) = Zdata(IT)
                Call CosCalc2(Ps, Tj, Tc)    '各軸方向の距離から各軸の方向余弦を計算
                For K = 1 To 3
                    Rs(K) = Cspring(I, 1) * Tc(K)   'ばね定数を各軸に配分
                    Fs(K) = Fspring(I, 1) * Tc(K)   '荷重を各軸に配分
                Next K
                [IS] = Ndim * (Kcomp([IS]) - 1)
                IT = Ndim * (Kcomp(IT) - 1)

                For K = 1 To 2    '節点間の作用は同じなので...
                    If K = 1 Then
                        [IF] = [IS]
                        s = 1.0#
                    Else
                        [IF] = IT
                        s = -1.0#
                    End If
                    For J = 1 To 3
                        [IF] = [IF] + 1
                        IW = Lcomp([IF])    'IW:主変数番号
                        If IW > 0 Then
                            IT1 = Idiag(IW)
                            Tk(IT1) = Tk(IT1) - Rs(J) * Tc(J)      '対角要素
                            TfD(IW) = TfD(IW) + s * Fs(J)
                            If J < 3 Then
                                For KI = (J + 1) To 3
                                    KJ = [IF] + KI - J
                                    J1 = Lcomp(KJ)
                                    If J1 > 0 Then
                                        ID = Idiag(J1) - J1 + IW  '下三角列成分
                                        Tk(ID) = Tk(ID) - Rs(J) * Tc(KI)
                                    End If
                                Next KI
                            End If
                            ' The coupling block is written once, from the node with the smaller
                            ' full address, because the row equation IW must be below the column
                            ' equation J1 for the upper-triangle position Idiag(J1)-J1+IW.
                            If K = 1 And [IS] < IT Then     '節点間の連成成分
                                For KI = 1 To 3
                                    KJ = IT + KI
                                    J1 = Lcomp(KJ)
                                    If J1 > 0 Then
                                        ID = Idiag(J1) - J1 + IW
                                        Tk(ID) = Tk(ID) + Rs(J) * Tc(KI)
                                    End If
                                Next KI
                            ElseIf K = 2 And IT < [IS] Then
                                For KI = 1 To 3
                                    KJ = [IS] + KI
                                    J1 = Lcomp(KJ)
                                    If J1 > 0 Then
                                        ID = Idiag(J1) - J1 + IW
                                        Tk(ID) = Tk(ID) + Rs(J) * Tc(KI)
                                    End If
                                Next KI
                            End If
                        End If
                    Next J
                Next K
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Adds the upper half of Ek into Tk through NPrefer, skipping removed components. The larger
    ''' of the two equation numbers is used as the column, because local order and equation order
    ''' can differ and only the upper triangle is stored.
    ''' </summary>
    Private Sub StoreS()
        '＜機能＞     局所要素マトリックスを全体マトリックスへ重ね合わせ
        '＜入力＞    Nvar,NPrefer(),Ek(,)
        '＜出力＞    Tk()
        Dim I, J, J2, K, KK As Integer
        For I = 1 To Nvar
            J = NPrefer(I)
            If J > 0 Then
                For K = I To Nvar
                    J2 = NPrefer(K)
                    If J2 > 0 Then
                        If (J > J2) Then
                            KK = Idiag(J) - J + J2
                        Else
                            KK = Idiag(J2) - J2 + J
                        End If
                        Tk(KK) = Tk(KK) + Ek(I, K)
                    End If
                Next K
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Computes nodal stresses for the current Disp2. For each element it gathers the full
    ''' displacements in Eu, TfS plus the dynamic part as in ResFile2, and lets ElemMatrix with
    ''' istage 1 fill Sgaus at the 27 Gauss points. It extrapolates those to the 20 nodes through
    ''' Tr, adds them into Tp and counts the contributions in Nw. KM starts at 0 on each call, so D
    ''' is built for the first element.
    ''' </summary>
    Private Sub StressCalc()
        '＜機能＞    要素のガウス点における応力と各節点における応力
        '＜入力＞    Xdata(),Ydata(),Zdata(),NNelem(),Ndim,
        '           KindElem,Kcomp(),Lcomp(),DataMat(,),D(,)
        '           Tr(,),Sgaus(),Npoint,Nstress,Eu()
        '＜出力＞    Nw(),Tp(,)
        Dim I, J, K, N, KK, K2, KM, I1, IA, JC As Integer
        Dim CONT, NX, NG As Integer
        Dim E, rnu As Single
        Dim TP1 As Single
        '＜初期設定＞
        If KindElem = 0 Then
            NG = 27
            NX = 20
            '補間マトリックスを定数として与える
            Call TrSet(Tr)      '内挿マトリックスＴｒをセット
        End If
        JC = 1
        K2 = 0
        '＜節点データセット＞
        For I = 1 To Npoint
            Nw(I) = 0
            For J = 1 To Nstress
                Tp(I, J) = 0.0#
            Next J
        Next I

        Application.DoEvents()

        ' ＜要素の応力計算開始＞
        CONT = 0
        For J = 1 To Nelem    '全要素でのループ開始（Ｊ：要素番号）
            K = 0     '整理後のEu()の配列添字
            For N = 1 To NX    '要素内の全節点でのループ開始
                I = NNelem(J, N)     '節点番号
                KK = Ndim * (I - 1)    'TfS()の基本アドレス
                K2 = Ndim * (Kcomp(I) - 1)      '整理後の拘束コードのアドレス基本番地
                For I1 = 1 To Ndim   '主変数成分
                    K = K + 1
                    KK = KK + 1
                    K2 = K2 + 1
                    ' TfS is addressed by original node number and Lcomp through Kcomp; a removed
                    ' component reads Disp2(0), which stays 0.
                    Eu(K) = TfS(KK) + Disp2(Lcomp(K2))
                Next I1
            Next N
            'ガウス点の応力の計算
            Call ElemMatrix(J, JC, KM, E, rnu)
            'ガウス点の応力を節点へ内挿
            For N = 1 To NX
                For I = 1 To Nstress
                    Spoint(N, I) = 0.0#
                Next I
                For IA = 1 To NG
                    TP1 = Tr(N, IA)
                    For I1 = 1 To Nstress
                        Spoint(N, I1) = Spoint(N, I1) + TP1 * Sgaus(IA, I1)
                    Next I1
                Next IA
            Next N

            For N = 1 To NX     '節点の応力に加算
                I = NNelem(J, N)    '節点番号の引き出し
                Nw(I) = Nw(I) + 1    '節点に寄与する要素数
                For K = 1 To Nstress
                    Tp(I, K) = Tp(I, K) + Spoint(N, K)
                Next K
            Next N
            If CONT < 99 Then
                CONT = CONT + 1
            Else
                Application.DoEvents()
                CONT = 0
            End If
        Next J
    End Sub

    ''' <summary>
    ''' Finds the principal stresses as roots of λ³ - I1·λ² + I2·λ - I3, with CBUF(2) = -I1, CBUF(1)
    ''' = I2 and CBUF(0) = -I3. The cubic's turning points S1 &lt;= S2 separate the roots. The
    ''' largest root is searched in [S2, S2+range] and the smallest in [S1-range, S1], where range
    ''' is the spread of the six components. Example: sx=100 and the rest 0 give roots 100 and 0,
    ''' τmax 50 and Mises 100.
    ''' </summary>
    Private Sub StressMain(ByVal sx As Single, ByVal sy As Single, ByVal sz As _
        Single, ByVal txy As Single, ByVal tyz As Single, ByVal tzx As Single, _
        ByRef sm1 As Single, ByRef sm2 As Single, ByRef tmax As Single, ByRef _
        sm As Single)
        '＜機能＞    応力ＳＸ、ＳＹ、ＳＺ、ＴＸＹ、ＴＹＺ、ＴＺＸから、
        '                    最大・最小主応力、最大せん断応力、ミーゼス応力を計算する。
        '＜入力＞    sx,sy,sz,txy,tyz,tzx 　　　　　応力成分
        '＜出力＞    sm1,sm2,tmax,sm
        Dim I As Integer
        Dim MAXST, MINST, SA1 As Single
        Dim A1, A2, A3, S1, S2 As Single
        '＜特性方程式の係数計算＞
        Dim CBUF(2) As Single      '方程式のバッファ
        CBUF(2) = -(sx + sy + sz)     'Ｘ２の項
        A1 = sx * sy + sy * sz + sz * sx    'Ｘの項
        A2 = txy * txy + tyz * tyz + tzx * tzx
        CBUF(1) = A1 - A2
        A1 = sx * sy * sz
        A2 = sx * tyz * tyz + sy * tzx * tzx + sz * txy * txy
        A3 = 2.0F * txy * tyz * tzx
        CBUF(0) = -(A1 - A2 + A3)    '定数項
        '＜導関数の零点を求める＞
        A1 = CBUF(2) ^ 2 - 3.0F * CBUF(1)
        ' I1² - 3·I2 equals half the sum of squared differences of the principal stresses, so in
        ' exact arithmetic it is never negative.
        A2 = Math.Sqrt(A1)
        S1 = (-CBUF(2) - A2) / 3.0F
        S2 = (-CBUF(2) + A2) / 3.0F
        '＜応力成分の最大と最小から探索幅を求める＞
        MAXST = sx
        MINST = sx
        For I = 1 To 5
            Select Case I
                Case 1
                    SA1 = sy
                Case 2
                    SA1 = sz
                Case 3
                    SA1 = txy
                Case 4
                    SA1 = tyz
                Case 5
                    SA1 = tzx
            End Select
            If SA1 > MAXST Then
                MAXST = SA1
            ElseIf SA1 < MINST Then
                MINST = SA1
            End If
        Next I
        A1 = MAXST - MINST
        A2 = S2
        A3 = S2
        Call EquaCalc(CBUF, A2, A3, A3 + A1)
        sm1 = A2

        A2 = S1
        A3 = A2 - A1
        Call EquaCalc(CBUF, A2, A3, S1)
        sm2 = A2

        tmax = 0.5 * (sm1 - sm2)
        ' Mises stress: the square root of half the summed squared normal-stress differences plus
        ' three times the summed squared shears.
        A1 = 0.5 * ((sx - sy) ^ 2 + (sy - sz) ^ 2 + (sz - sx) ^ 2)
        A1 = A1 + 3.0# * (txy ^ 2 + tyz ^ 2 + tzx ^ 2)
        sm = Math.Sqrt(A1)
    End Sub

    ''' <summary>
    ''' Clears the load vector before each step's loads are applied; index 0 is left alone.
    ''' </summary>
    Private Sub TfVecClear(ByVal nx As Integer)
        '＜機能＞    Ｆベクトルのクリヤー
        '＜入力＞    nx
        Dim i As Integer

        For i = 1 To nx
            TfD(i) = 0.0#
        Next i
    End Sub

    ''' <summary>
    ''' Splits seconds into hours, minutes and seconds, rounding the seconds up with +1 before CInt.
    ''' Example: 3725.4 s gives 1h 2min 6s.
    ''' </summary>
    Private Sub TimConv(ByRef tima As String, ByVal rsec As Single)
        '<機能>     秒数を時分秒に
        '<入力>     RSEC
        Dim RH, RM As Single
        RH = Int(rsec / 3600)
        rsec = rsec - RH * 3600
        RM = Int(rsec / 60)
        '秒数をTimaにセット
        rsec = CInt(rsec + 1 - RM * 60)
        tima = Str(RH) & "h" & Str(RM) & "min" & Str(rsec) & "s"
    End Sub

    ''' <summary>
    ''' Elapsed seconds between two times of day, to the millisecond; if the two dates differ one
    ''' full day is added, so it fits laps shorter than a day.
    ''' </summary>
    Private Function TimeLap(ByVal date1 As Date, ByVal date2 As Date) As Single
        '<機能>     1回のサイクルの実行時間の計測
        '<入力>     DATE1，DATE2: Date型。1回のサイクルの開始時と終了時
        Dim Tc1, Tc2 As Single
        Tc1 = 0.0#
        If date1.Date = date2.Date = False Then Tc1 = 86400.0#
        Tc2 = 3600 * date1.Hour + 60 * date1.Minute + date1.Second   'Tc2:開始時の秒数
        Tc2 = Tc2 + 0.001 * date1.Millisecond       'Tc2:開始時の秒単位の時刻
        Tc1 = Tc1 + 3600 * date2.Hour + 60 * date2.Minute + date2.Second  'Tc1:終了時の秒数
        Tc1 = Tc1 + 0.001 * date2.Millisecond
        TimeLap = Tc1 - Tc2
    End Function


    ''' <summary>
    ''' Builds the effective Newmark matrix M + dt/2·C + Beta·dt²·K in Tk. Full C is added over
    ''' every skyline entry when it comes from proportional damping or includes dampers;
    ''' diagonal-only C is added on the diagonal alone. Example: dt=0.01 and Beta=0.25 give factors
    ''' 0.005 for C and 0.000025 for K.
    ''' </summary>
    Private Sub TKmatSet()
        '＜機能＞    重ね合わせ係数マトリックスの作成
        '＜入力＞    NumEff, Beta, DTime, RKmatb(),Cmatb()
        '            RMmatb(),Idiag(),Norder
        '＜出力＞    TK()
        Dim I, IH As Integer
        Dim T As Single, TT As Single

        For I = 1 To NumEff
            Tk(I) = 0.0#
        Next I

        T = 0.5 * DTime
        TT = Beta * DTime * DTime
        For I = 1 To NumEff
            Tk(I) = TT * RKmatb(I)   'Beta*DTime^2*RKmatbの書込
            If KindVEqua = 1 And (KindDamp = 0 Or Ndamp > 0) Then
                Tk(I) = Tk(I) + T * Cmatb(I)  '0.5*DTime*Cの書込
            End If
        Next I

        For I = 1 To Norder
            Tk(Idiag(I)) = Tk(Idiag(I)) + RMmatb(I)
        Next I
        If KindVEqua = 1 Then
            If KindDamp = 1 And Ndamp = 0 Then    'Ｃが対角要素のみの場合
                For I = 1 To Norder
                    IH = Idiag(I)
                    Tk(IH) = Tk(IH) + T * Cmatb(IH)
                Next I
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole analysis when the form loads, showing each stage and its time in PictureBox1.
    ''' The order is fixed: renumbering, InitBase, skyline profile, static loads, assembly and
    ''' springs, optional static solve, removal of prescribed components, mass and damping, header,
    ''' then either the transient loop or the periodic iteration, and finally the maxima table and
    ''' closing message.
    ''' </summary>
    Private Sub FEM3VRCal4_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim I, J, K, KB, KC, KD, KS, KV, JC, N, NA2, Kh, KK, res1, IX, IY, ik, KConv As Integer
        Dim MBAND1, mb1 As Integer
        Dim EY, rnu As Single
        Dim FreeMem, TD, TD1, TDel, Tlap, Prev, TK1 As Single
        Dim TS, TE As Date
        Dim CS, T1 As String
        Dim ix1() As Single
        Dim iy1() As Single
        Dim iz1() As Single
        Dim gP As System.Drawing.Graphics
        Dim fnt As System.Drawing.Font
        Dim bsh As System.Drawing.Brush
        gP = PictureBox1.CreateGraphics()    'グラフィックスオブジェクトの取得
        fnt = New System.Drawing.Font("ＭＳ ゴシック", 9)
        bsh = New System.Drawing.SolidBrush(System.Drawing.Color.Black) '塗りつぶし色
        Me.Show()
        T1 = ""
        Call TimCal(0, T1)
        CS = "計算開始   " & T1
        gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
        gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
        Label1.Text = "計算実施中！"
        Label2.Text = "しばらくお待ちください。"
        Label3.Text = ""      'ラベルの表示
        '＜節点番号の整理＞
        ReDim ix1(Npoint)
        ReDim iy1(Npoint)
        ReDim iz1(Npoint)
        Call AxisValueTreat(ix1, iy1, iz1)
        '＜バンド幅の計算＞
        ReDim Kcomp(Npoint), KRcomp(Npoint)

        ' Kcomp starts as the identity; BandWidth2 and PnumImproveNew then give the renumbering
        ' and the half bandwidth MBAND1 used by every solve.
        For I = 1 To Npoint
            Kcomp(I) = I
        Next I
        Call BandWidth2(mb1, Kcomp)
        Call PnumImproveNew(MBAND1, mb1, ix1, iy1, iz1)
        Erase ix1, iy1, iz1
        Application.DoEvents()
        ' InitBase needs the final Kcomp, and InitialSet2S needs the Lcomp and Neff it sets.
        Call InitBase()
        Mband = MBAND1
        CS = "初期設定  "
        Call TimCal(1, T1)
        CS = CS & T1
        gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
        gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
        '＜初期値の設定＞
        Call InitialSet2S(MBAND1)
        'TfD()の初期化
        If KindSLoad > 0 Then
            Call InitialLoad()
        End If
        If IsDisposed Then Exit Sub '座標位置荷重のエラーで閉じたなら
        CS = "解析要素計算  "
        Call TimCal(1, T1)
        CS = CS & T1
        gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
        gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
        KB = 0
        Application.DoEvents()   'windows関連の処理
        NA2 = 0
        ' Assembles all elements into Tk; KB carries the last material number so D is rebuilt only
        ' when the material changes.
        For I = 1 To Nelem   '要素数ループ、局所要素マトリックスの作成と配布ループ
            Call ElemMatrix(I, 0, KB, EY, rnu)
            Call StoreS()

            If NA2 < 99 Then
                NA2 = NA2 + 1
            Else
                Application.DoEvents()      'その他のwindows関連の処理
                NA2 = 0
            End If
        Next I

        If Nspring > 0 Then Call SpringSet()    '要素の外の剛性、荷重の付加
        ' RKmatb keeps the unfactorized stiffness, because RestCond and Solver1 below overwrite
        ' Tk.
        For I = 1 To NumEff
            RKmatb(I) = Tk(I)    'RKmatb()にKマトリックスのコピー
        Next I

        If KindSLoad > 0 Then
            '静荷重による変位を求める。強制変位を境界条件として与える
            For K = 1 To NBvar
                ' Non-zero prescribed components are still equations here, so RestCond imposes
                ' them and the static solve returns a displacement field that honours them.
                KC = Lcomp(KBfix(K))
                If KC > 0 Then
                    TK1 = VBfix(K)
                    Call RestCond(KC, MBAND1, Neff, TK1)
                End If
            Next K

            '＜連立方程式の解を求める＞
            Call Solver1(Neff)
            Call Solver2(MBAND1, Neff)

            '＜静的変位ベクトルTfS()の書込＞
            For I = 1 To Npoint
                ' TfS is written by original node address so StressCalc and ResFile2 can add it
                ' directly; a removed component reads TfD(0), which stays 0, so its static
                ' displacement is 0.
                KB = Ndim * (I - 1)
                KC = Ndim * (Kcomp(I) - 1)
                For K = 1 To Ndim
                    JC = KB + K
                    KD = KC + K
                    TfS(JC) = TfD(Lcomp(KD))
                Next K
            Next I
        ElseIf Kboundfree = 0 Then
            '固定境界の時だけ動く
            For J = 1 To Nbound
                ' Without a static load the prescribed values themselves become TfS.
                KS = Ndim * (Nrest(J) - 1)

                '境界条件のある節点の強制変位を書込
                For K = 1 To Ndim
                    If Jdirect(J, K) > 0 Then
                        TK1 = Vdirect(J, K)
                        KV = KS + K
                        TfS(KV) = TK1
                    End If
                Next K
            Next J
        End If
        Application.DoEvents()
        CS = "動解析初期設定  "
        Call TimCal(1, T1)
        CS = CS & T1
        gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
        gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
        ' The prescribed components leave the system only now, after the static solve has used
        ' them.
        Call InitialSet1()    '強制変位のある自由度を除く
        Call InitialSet2()    '入力条件指定部分

        Call MmatSet()    '質量マトリックスＭを生成
        If KindVEqua > 0 Then Call CmatSet()    '粘性マトリックスＣを生成
        Call MatMaxCalc()   '行列要素の最大値
        Call ResFile1U(MBAND1)   '結果ファイルの作成（その１−スカイライン法）
        ReDim FLoadVib(NPvib, 3), FLoadVibI(NPvib, 3), FLoadVibX(NPvib, 3)
        ' Beta 0.25 with the 0.5 velocity weight in DispCalc gives the average-acceleration form
        ' of the Newmark method.
        Beta = 0.25    'ニューマーク法のβ
        N = Norder
        ReDim Accel1(N), Accel2(N), Disp1(N), Disp2(N), Vel1(N), Vel2(N)
        '＜時刻での計算開始＞
        Application.DoEvents()   'その他のwindows関連の処理
        CS = "動解析開始  "
        Call TimCal(1, T1)
        CS = CS & T1
        gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
        gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
        '＜時間メッシュでの計算開始＞
        KConv = 0   '周期応答の収束状態
        KVibOff = 0   '振動荷重の停止の目印
        '加速度を定める端点とその成分

        If KindLvib = 1 Then Call AccelPointSet()

        ' K counts steps, KK is the next row of FLvibTime, and Kh tracks the input: 0 while data
        ' remains, 1 at the last row, -1 and -2 once the input is over.
        If KAnal = 0 Then   '過渡応答の場合
            Prev = 0.01 * DTime   '端数
            TimeNew = 0.0#

            K = 0   'K:時間メッシュ番号
            KK = 0
            Kh = 0   '振動荷重の有無スイッチ、0あり、1なし
            Do  '主ループ開始、内部でTimeNewは≧TimeMaxで終了
                TS = Now
                Call TfVecClear(N)
                ' At step 0 the first row is read, and the block below at once shifts it into
                ' FLoadVibI and reads the second, so steps 0 to NstepF-1 interpolate between rows
                ' 1 and 2. Example: NstepF=5 at step 3 takes 0.4 of row 1 and 0.6 of row 2.
                If K = 0 Then Call LoadVibNew(Kh, KK)        '振動荷重をセット
                res1 = K Mod NstepF
                If res1 = 0 And Kh = 0 Then
                    '振動荷重の時刻に達したら、今の振動荷重値をFLoadVibI()にセットし、
                    '次の時刻の荷重値をFLoadVib()にセット
                    For IX = 1 To NPvib '振動荷重を定義する節点数ループ開始
                        For IY = 1 To 3 '各荷重成分
                            FLoadVibI(IX, IY) = FLoadVib(IX, IY)
                        Next IY
                    Next IX
                    Call LoadVibNew(Kh, KK)  '新しい時刻の振動荷重を設定
                End If
                '振動荷重
                If Kh > -2 Then
                    Call LoadVibSet(Kh, KindLvib, K, NstepF)
                End If
                ' Step 0 only sets the initial state, from the load just set, and AccelCalc starts at step 1.
                If K = 0 And KindLvib = 0 Then Call AccelInit() '初期加速度
                If K > 0 Then
                    '新加速度、変位、速度の計算
                    Call AccelCalc(MBAND1)  'スカイライン法による加速度の計算
                    Call DispCalc()         '変位と速度の計算
                End If
                res1 = K Mod Nstep
                ' Output on step 0 and every Nstep steps; res1 = -1 marks that this step was just
                ' written, so the end test does not write it twice.
                If K = 0 Or res1 = 0 Then   '定期書込条件
                    Call StressCalc()       '応力の計算
                    Call RoundTreat(KindTime, NbTime, TimeNew)
                    Call ResFile2(Kh, K)    'ステップ毎（時刻tn毎）の文字列CQを作成した後書込む
                    res1 = -1
                End If

                '終了条件
                If TimeNew >= TimeMax Then
                    If res1 >= 0 Then
                        Call RoundTreat(KindTime, NbTime, TimeNew)
                        Call ResFile2(Kh, K)
                    End If
                    Exit Do
                End If
                CS = "ｽﾃｯﾌﾟ" & Str(K) & " 終了  "
                Call TimCal(1, T1)
                CS = CS & T1
                gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
                gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
                ProgressBar1.Value = 100 * TimeNew / TimeMax

                If K > 1 Then
                    ' Remaining steps for the time estimate.
                    TD = TimeMax / DTime - K    'TD:残り時間メッシュ数
                    TE = Now
                    Tlap = TimeLap(TS, TE)
                    Call ReqTime(1.0#, TD, Tlap)
                End If

                K = K + 1
                ' Just below, TimeNew is snapped to TimeMax when within 1 percent of a step of it,
                ' so rounding cannot add an extra step.
                TimeNew = K * DTime
                '寸止め
                If TimeNew + Prev > TimeMax Then TimeNew = TimeMax
                Call NewStep(N)   '１ステップ最後の処理
                Application.DoEvents()      'その他のwindows関連の処理
            Loop

        Else    '周期応答解析の場合（KAnal=1)
            ' One load cycle is split into NdivCyc steps; up to NKmax+1 cycles run while the
            ' per-cycle peak displacement settles.
            DTime = 1.0F / FreqLVib / NdivCyc
            ReDim Accel0(N), Disp0(N), Vel0(N)
            TD = (NKmax + 1) * NdivCyc
            TD1 = TD

            Call TfVecClear(N)
            Call LoadVibSet2(KindLvib, 0)  '振動荷重を与える節点にセットする
            If KindLvib = 0 Then Call AccelInit()  '初期加速度
            ' The state set by LoadVibSet2 at angle 0, plus AccelInit for load input, becomes the
            ' start of the first cycle.
            For J = 1 To N
                Accel1(J) = Accel2(J)
                Disp1(J) = Disp2(J)
                Vel1(J) = Vel2(J)
                Accel0(J) = Accel2(J)
                Disp0(J) = Disp2(J)
                Vel0(J) = Vel2(J)
            Next J

            ' ＜繰返し計算開始＞
            For ik = 1 To (NKmax + 1)    '＜ik＝繰返し計算ループ開始＞
                DeltaMax = 0.0#   '繰返しの誤差を求める（変位とした）
                For K = 1 To NdivCyc '＜K＝1周期内の時刻メッシュ番号ループ開始＞
                    TS = Now
                    Call TfVecClear(N)
                    Call LoadVibSet2(KindLvib, K)
                    Call AccelCalc(MBAND1)    'スカイライン法による加速度の計算
                    Call DispCalc()           '変位と速度の計算
                    Call DispCheck()
                    '収束後の周期では結果を出力する
                    If KConv > 0 Then
                        Call StressCalc()
                        Call ResFile2(0, K)
                    End If
                    ' At the end of each cycle, from the second on, the peak is compared with the
                    ' previous cycle's.
                    If K = NdivCyc Then   '＜繰返し終了判定開始＞
                        If ik > 1 Or KConv > 0 Then     '2回目以降
                            If KConv > 0 Then       '出力周期の終了
                                Call ConvResult(KConv, ik)
                                KConv = 2   '周期応答の出力で終了
                            Else  '以下、各周期ごとの収束判定
                                TDel = Math.Abs(DeltaMax - DeltaMaxb)
                                ' A peak that is zero and unchanged means nothing moves; KConv=3
                                ' ends the run without a maxima table.
                                If DeltaMax = 0.0# And TDel = 0.0# Then
                                    KConv = 3
                                    Exit For
                                End If
                                ' Convergence needs more than five cycles and a relative change
                                ' below EpsCalc. Example: peaks 1.000 and 1.002 with EpsCalc 0.005
                                ' give 0.002 < 0.005. The state is then blended once more and
                                ' written at angle 0. One more cycle then runs with output, after
                                ' which KConv becomes 2.
                                If ik > 5 And TDel < DeltaMax * EpsCalc Then '定常な周期に入った
                                    Call ConvResult(KConv, ik)
                                    Call InitAdjust(N)
                                    Call StressCalc()
                                    TimeNew = 0.0#
                                    Call ResFile2(0, 0)      '結果
                                    KConv = 1
                                    TD = NdivCyc + 1
                                    TD1 = TD
                                End If
                            End If
                        End If

                        DeltaMaxb = DeltaMax
                        ' Until convergence each cycle restarts from the blended state.
                        If KConv = 0 Then Call InitAdjust(N)
                    End If
                    CS = "ik=" & Str(ik) & " istep=" & Str(K) & " 終了  "
                    Call TimCal(1, T1)
                    CS = CS & T1
                    gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
                    gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画

                    ' TD counts the remaining steps for the progress bar and time estimate; it is
                    ' reset to one cycle plus one when convergence is found.
                    TD = TD - 1.0#
                    ProgressBar1.Value = 100 * (TD1 - TD) / TD1
                    '残り時間を計算
                    TE = Now
                    Tlap = TimeLap(TS, TE)
                    Call ReqTime(1.0#, TD, Tlap)

                    If KConv = 1 Then TimeNew = TimeNew + DTime
                    Call NewStep(N)   '１ステップ最後の処理
                    Application.DoEvents()      'その他のwindows関連の処理
                Next K            '＜K＝1周期内の時刻メッシュ番号ループ終了＞
                If KConv > 1 Then Exit For
            Next ik       '＜ik＝繰返し計算ループ終了＞
        End If        '周期応答解析の場合の分岐の終わり
        CS = "ｽﾃｯﾌﾟ計算終了   "
        Call TimCal(1, T1)
        CS = CS & T1
        gP.Clear(System.Drawing.Color.White)        '←　前のデータを消す
        gP.DrawString(CS, fnt, bsh, 1, 1)    '文字列の描画
        ' With KConv 3 no maxima are written, but the file is still closed below.
        If KConv < 3 Then
            Call ResFile3(KConv)
        End If
        ProgressBar1.Value = 100    'プログレスバーの最大値にする
        Call TimCal(1, T1)
        FreeMem = Int(FreeMemoryGet() / 1000.0#)
        CS = "END   " & T1 & "   " & Str(FreeMem) & "MB free"
        SwK.WriteLine(CS)        '書込む
        SwK.Close()
        Label3.Text = CS

        Label1.Text = "計算終了！"

        ' Results count as delivered only for the transient run or a completed periodic output
        ' cycle.
        If KAnal = 0 Or KConv = 2 Then
            Label2.Text = "計算結果をファイルへ出力しました。"
            CS = "計算が終了しました。"
            CS = CS & vbCrLf & CalcRes
        Else
            Label2.Text = "計算結果は出力されませんでした。"
            If KConv = 0 Then
                CS = "収束しませんでした！"
            ElseIf KConv = 1 Then
                CS = "収束しましたが、計算回数不足です！"
            ElseIf KConv = 3 Then
                CS = "変位が0のままです！"
            End If
        End If
        Me.BringToFront()
        ' In batch mode no dialog is shown; Kfinish is set instead.
        If KindBatch = 0 Then
            MsgBox(CS, , "計算確認")
        Else
            Kfinish = 1
        End If
        gP.Dispose()
        Close()         '表示ウィンドウを閉じる
    End Sub

End Class
