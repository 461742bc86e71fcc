Public Class FEM3VRPosF

End Class
