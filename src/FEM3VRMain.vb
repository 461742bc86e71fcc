Public Class FEM3VRMain

End Class
