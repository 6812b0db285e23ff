Namespace SentAuditoria
    Public Class Auditoria
        ' Writes one audit row through the caller's command, so that it joins the caller's transaction.
        Public Sub InsertarTabla(ByVal tabla As String, ByVal codigo As String, ByVal descripcion As String, ByVal inserta As Integer, ByVal modifica As Integer, ByVal elimina As Integer, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
            cmd.CommandText = "INSERT INTO AUDITORIA(TABLA, CODIGO, DESCRIPCION, INSERTA, MODIFICA, ELIMINA, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                                "VALUES(@TABLA, @CODIGO, @DESCRIPCION, @INSERTA, @MODIFICA, @ELIMINA, @CODUSUARIO, @CODEMPRESA, GETDATE())"
            ' The command may still hold the parameters of an earlier call.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@TABLA", tabla)
            cmd.Parameters.AddWithValue("@CODIGO", If(codigo, ""))
            cmd.Parameters.AddWithValue("@DESCRIPCION", If(descripcion, ""))
            cmd.Parameters.AddWithValue("@INSERTA", inserta)
            cmd.Parameters.AddWithValue("@MODIFICA", modifica)
            cmd.Parameters.AddWithValue("@ELIMINA", elimina)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
