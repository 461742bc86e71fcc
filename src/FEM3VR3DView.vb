''' <summary>
''' 3D作画ルーチン：座標変換、透視投影、画面座標、隠面処理の面リスト、マウス矩形の要素検索、回転。
''' フォームのコントロールには触れず、引数と共有変数だけを使う。
''' </summary>
Public Module FEM3VR3DView

    Public Sub AxisCheckS(ByVal k1 As Integer, ByVal k2 As Integer, ByRef xmin As Single, ByRef xmax As Single, ByRef ymin As Single, ByRef ymax As Single, ByVal xs() As Single, ByVal ys() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub ModelTrans(ByVal n As Integer, ByVal x() As Single, ByVal y() As Single, ByVal z() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub CoordiChange(ByVal rlenb As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub PerspecCalc(ByVal k1 As Integer, ByVal k2 As Integer, ByVal rscr As Single, ByVal xv() As Single, ByVal yv() As Single, ByVal zv() As Single, ByVal xs() As Single, ByVal ys() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub TmatrixCalD(ByVal ax As Single, ByVal ay As Single, ByVal az As Single, ByVal t(,) As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub TmatrixCalE(ByVal ax As Single, ByVal ay As Single, ByVal az As Single, ByVal t(,) As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub TmatMulti(ByVal a(,) As Single, ByVal b(,) As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub DrawScale(ByVal dpix As Single, ByVal dpiy As Single, ByVal dx As Single, ByVal dy As Single, ByVal xmin As Single, ByVal xmax As Single, ByVal ymin As Single, ByVal ymax As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub XYCalc(ByRef x As Single, ByRef y As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub MouseCalc()
        Throw New NotImplementedException()
    End Sub

    Public Sub InnerCheck2(ByVal k1 As Integer, ByVal k2 As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub OuterReset(ByVal k1 As Integer, ByVal k2 As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub EyeCheck(ByVal k1 As Integer, ByVal k2 As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub SurfSort(ByVal k1 As Integer, ByVal k2 As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub PaintExe(ByVal gr As Graphics, ByVal n As Integer, ByVal colorx As Color, ByVal kind As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub DrawFocusRect(ByVal gr As Graphics)
        Throw New NotImplementedException()
    End Sub

    Public Sub ElemSearch(ByRef k1 As Integer, ByRef k2 As Integer, ByVal xs() As Single, ByVal ys() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub RotateCalc(ByRef kq As Integer, ByRef ang As Single)
        Throw New NotImplementedException()
    End Sub

    Public Sub DispRateAnim(ByRef ratio As Single, ByVal delta As Single)
        Throw New NotImplementedException()
    End Sub

End Module
