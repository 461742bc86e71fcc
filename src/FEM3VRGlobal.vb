''' <summary>
''' 全フォームが共有する変数（定数、入力データ、構造データ、計算結果、3D作画）と、
''' データファイルの読込み、一時ファイル、端数処理、時間表示のルーチン。
''' 配列は添字1から使う。
''' </summary>
Public Module FEM3VRGlobal
    '定数
    Public Const Cr As String = vbCrLf
    Public Ndim As Integer = 3, Ngaus As Integer = 3
    'Kversion：1 陰解法（このプログラム）
    Public Kversion As Integer = 1

    'ファイルと文字列
    Public Fm As String = "", Fy As String = "", Fstruct As String = "", Fgraph As String = ""
    Public DirOpen As String = "", Title As String = "", CalcRes As String = ""

    '処理の種類と設定
    Public KindPost, KfileOK, KindGraph, KvalueG, NPgraph, Kscreen, KrearTreat, KdispMat, KmousePoint As Integer
    Public KindBatch, Kfinish, KindSolver As Integer

    '解析条件
    Public KAnal, KindSLoad, KindVEqua, KindDamp, KindLvib, Kboundfree As Integer
    Public Nstep, NstepF, NdivCyc, NKmax As Integer
    Public TimeMax, DTime, TimeNew, AngleN, FreqLVib, EpsCalc As Single

    '構造データ
    Public KindElem, Npoint, Nelem, Nmat, Nall, Nstress, Nvar As Integer
    Public Xdata(), Ydata(), Zdata() As Single
    Public NNelem(,), NumMat() As Integer
    Public DataMat(,) As Single

    '減衰
    Public CoeffM, CoeffK As Single
    Public RMmatrix(), Cmatrix() As Single
    Public Norder As Integer

    '境界条件
    Public NboundP, NboundS As Integer
    Public NrestP(), JdirectP(,), KBsurf(,), JdirectS(,) As Integer
    Public VdirectP(,), VdirectS(,) As Single

    '静荷重
    Public Nforce, NforceA, Nsurf, KindGrav, KindRevF As Integer
    Public KPforce(), KPsurf(,) As Integer
    Public Force(,), XFA(), YFA(), ZFA(), ForceA(,), Pnorm() As Single
    Public GravMulti(3) As Single
    Public RevPS, AccGrav, EpsL, CInc, CRed As Single

    'ばねとダンパー
    Public Nspring, Ndamp As Integer
    Public KPspring(,), KPdamp(,) As Integer
    Public Cspring(,), Fspring(,), DataDamp(,) As Single

    '振動外力
    Public NPvib, NLvib, NvibTime As Integer
    Public KPvib(), JLoadVib(,) As Integer
    Public FLvibTime(,), DataFreq(,) As Single

    '要素計算の作業領域
    Public NPrefer(), Kcomp(), KRcomp() As Integer
    Public XE(20), YE(20), ZE(20) As Double
    Public Shape(20), Dx(20), Dy(20), Dz(20) As Double
    Public XG(27), YG(27), ZG(27) As Double
    Public RinvJ(3, 3) As Double
    Public PosGaus(3), WeightG(3) As Double
    Public Rlenmax As Single
    Public AxisMax(3), AxisMin(3) As Single

    '計算結果（現在の出力ステップ）
    'Tdisp：節点変位（δX,δY,δZ）、Tstress：節点応力（σx～σmises の10個）
    Public Kstep As Integer
    Public Tdisp(,), Tstress(,), Tu() As Single
    Public Xnew(), Ynew(), Znew() As Single

    'グラフ
    Public KPgraph(20) As Integer

    '3D作画
    Public KE1, KE2, NSdraw As Integer
    Public KdrawElem(), KSelem(,), KEorder(), KSorder() As Integer
    Public KsurfPoint(8) As Integer
    'KE3DCut(1)：面切断の実行（0:なし）、(2)：切断面の軸（1:X 2:Y 3:Z）、(3)：残す側（1:小さい側 2:大きい側）
    Public KE3DCut(3) As Integer
    Public DispRatio, DistFactor, HFactor, Eyeh, EyeAngle, Rlenmodel, ZRotate As Single
    Public XaxisMin, XaxisMax, YaxisMin, YaxisMax As Single
    Public Xlower, Xupper, Ylower, Yupper As Single
    Public CenterPos(3) As Single
    Public TransMat(4, 4) As Single
    Public Xmodel(), Ymodel(), Zmodel(), Xmodel2(), Ymodel2(), Zmodel2() As Single
    Public Xview(), Yview(), Zview(), Xview2(), Yview2(), Zview2() As Single
    Public Xscreen(), Yscreen(), Xscreen2(), Yscreen2() As Single
    Public Xdraw(8), Ydraw(8) As Single
    Public Xmouse(2), Ymouse(2) As Single

    Public Sub DfileInputU(ByVal f As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub Dfile2InputU(ByVal f As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub CfileInputU(ByVal f As String, ByRef ki As Integer, ByVal kstep As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub FileName(ByVal full As String, ByRef fbase As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub TmpFileOut()
        Throw New NotImplementedException()
    End Sub

    Public Sub TmpFileIn()
        Throw New NotImplementedException()
    End Sub

    Public Sub OptFileOut()
        Throw New NotImplementedException()
    End Sub

    Public Sub TimCal(ByVal kind As Integer, ByRef s As String)
        Throw New NotImplementedException()
    End Sub

    Public Function FreeMemoryGet() As Single
        Throw New NotImplementedException()
    End Function

    Public Sub RoundPrep(ByRef kind As Integer, ByRef nb As Integer, ByVal v As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub RoundPrep2(ByRef kind As Integer, ByRef nb As Integer, ByVal dt As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub RoundTreat(ByVal kind As Integer, ByVal nb As Integer, ByRef v As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub Elem3DPrep()
        Throw New NotImplementedException()
    End Sub

End Module
