Namespace Funcion
    ' SubzonaClientes only creates it.
    Public Class Funcion
    End Class
End Namespace
