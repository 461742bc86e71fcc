''' <summary>
''' 20節点固体要素（KindElem 0）の形状関数、ヤコビアン、要素面、座標位置の要素検索、
''' ガウス点から節点への応力外挿、スカイライン法の節点番号付け替え、振動計算の準備。
''' </summary>
Public Module FEM3VRElem

    Public Sub ShapeFunc(ByVal kind As Integer, ByVal xi As Double, ByVal eta As Double, ByVal zeta As Double)
        Throw New NotImplementedException()
    End Sub

    Public Sub JacobElem(ByVal ie As Integer, ByVal kind As Integer, ByVal kp As Integer, ByRef det As Double)
        Throw New NotImplementedException()
    End Sub

    Public Sub JacobElem2(ByVal ie As Integer, ByVal kp As Integer, ByRef det As Double, ByVal nf() As Integer)
        Throw New NotImplementedException()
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

    Public Sub SurfaceVector(ByVal vn() As Single, ByVal vx() As Single, ByVal vy() As Single, ByVal vz() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub CosCalc2(ByVal a() As Single, ByVal b() As Single, ByVal c() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub ElemFA(ByRef ie As Integer, ByRef xi As Single, ByRef eta As Single, ByRef zeta As Single, ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub TrSet(ByVal t(,) As Single)
        Throw New NotImplementedException()
    End Sub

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

    Public Sub AxisValueTreat(ByVal a() As Single, ByVal b() As Single, ByVal c() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub BandWidth2(ByRef mb As Integer, ByVal kc() As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub PnumImproveNew(ByRef mbnew As Integer, ByVal mbold As Integer, ByVal a() As Single, ByVal b() As Single, ByVal c() As Single)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>振動計算の準備：NLvib、Norder、RMmatrix、Cmatrix（計算フォームを開く前に呼ぶ）</summary>
    Public Sub VibDataPrep()
        Throw New NotImplementedException()
    End Sub

End Module
