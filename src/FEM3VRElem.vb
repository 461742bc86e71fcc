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

    Public Sub SurfaceCond(ByVal face As Integer, ByRef ndir As Integer, ByVal nf() As Integer, ByVal ph() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub SurfaceSet(ByVal ie As Integer, ByVal face As Integer, ByVal nodes() As Integer)
        Throw New NotImplementedException()
    End Sub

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

    Public Sub AxisCheck(ByVal ie1 As Integer, ByVal ie2 As Integer, ByRef rlen As Single, ByVal amax() As Single, ByVal amin() As Single, ByVal x() As Single, ByVal y() As Single, ByVal z() As Single)
        Throw New NotImplementedException()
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
