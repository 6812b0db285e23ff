Namespace BD
    ' Opens the connections with the connection string "BD" of the calling program's App.config.
    Public Class ABD
        Public Sub Abrir(ByVal sqlc As SqlConnection)
            sqlc.ConnectionString = ConfigurationManager.ConnectionStrings("BD").ConnectionString
            sqlc.Open()
        End Sub
        Public Sub Cerrar(ByVal sqlc As SqlConnection)
            sqlc.Close()
        End Sub
    End Class
End Namespace
