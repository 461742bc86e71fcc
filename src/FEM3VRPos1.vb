Public Class FEM3VRPos1

End Class
