' Maintains the SUBZONACLIENTE table: it inserts, modifies and deletes rows, and reads codes by
' company and the number and description for one code. Every write method opens the shared
' connection, starts a named transaction, runs its SQL and an audit entry through the same
' command, then commits, or rolls back on any error. The connection, command, transaction and SQL
' text are class fields reused by every call, so calls on one instance must not overlap.
Imports System.Data.SqlClient

Public Class SubzonaClientes

    Dim funcion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim ser As New BD.ABD
    Dim sqlc As New SqlConnection
    Dim cmd As New SqlCommand
    Dim myTrans As SqlTransaction
    Dim sql As String
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Public Function Insertar(ByVal codigo As String, ByVal descripcion As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        ' The transaction name passed here is the same one used by the Rollback call in the Catch
        ' block.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarSubZona")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' The next code is MAX+1 under UPDLOCK and HOLDLOCK, which holds the lock until
            ' commit, so two concurrent inserts cannot compute the same value. If the highest code
            ' is 7, the new row gets 8; on an empty table ISNULL yields 0, so the first code is 1.
            ' The codigo argument is stored in NUMSUBZONA, not CODSUBZONA.
            sql = "DECLARE @CODIGO AS NUMERIC(18) " & _
                    "SET @CODIGO = (SELECT ISNULL(MAX(CODSUBZONA), 0) + 1 FROM SUBZONACLIENTE WITH (UPDLOCK, HOLDLOCK)) " & _
                        "INSERT INTO SUBZONACLIENTE(CODSUBZONA, NUMSUBZONA, DESSUBZONA, " & _
                                        "CODUSUARIO, CODEMPRESA, FECGRA) VALUES(@CODIGO, @NUMSUBZONA, @DESSUBZONA, " & codUsuario & ", " & codEmpresa & ", GETDATE())"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' If() turns Nothing into an empty string, because ADO.NET treats a parameter with a
            ' Nothing value as not supplied and the command would fail.
            cmd.Parameters.AddWithValue("@NUMSUBZONA", If(codigo, ""))
            cmd.Parameters.AddWithValue("@DESSUBZONA", If(descripcion, ""))
            cmd.ExecuteNonQuery()
            ' Parameters are cleared before the audit reuses cmd. Because cmd still carries
            ' myTrans, the audit row is in the same transaction, and a failed audit also undoes
            ' the insert.
            cmd.Parameters.Clear()
            ' The three flags mark the operation: 1,0,0 here, 0,1,0 in Modificar and 0,0,1 in
            ' Eliminar.
            auditoria.InsertarTabla("SubZona Cliente", codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Insertar = True
        Catch ex As Exception
            Try
                ' If the rollback itself throws, the method returns False by either path, and
                ' Finally still closes the connection.
                myTrans.Rollback("InsertarSubZona")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Insertar = False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function
    ''' <summary>
    ''' The row is found by its internal code. numcodigo is used only for the audit entry, and only
    ''' the description, user and date change.
    ''' </summary>
    Public Function Modificar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarSEGMENTO")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "UPDATE SUBZONACLIENTE SET DESSUBZONA = @DESSUBZONA, CODUSUARIO = " & codUsuario & _
                                ", FECGRA = GETDATE() WHERE CODSUBZONA = " & codigo & ""
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESSUBZONA", If(descripcion, ""))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("SubZona Cliente", numcodigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Modificar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarSEGMENTO")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            ' Of the three write methods, only this one shows the exception text to the user
            ' before returning False.
            MsgBox(ex.ToString)
            Modificar = False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function
    Public Function Eliminar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarSEGMENTO")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "DELETE FROM SUBZONACLIENTE WHERE CODSUBZONA = " & codigo & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            auditoria.InsertarTabla("SubZona Cliente", numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            ' The result is True even when no row matched, because the affected-row count is not
            ' checked.
            Eliminar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarSEGMENTO")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Eliminar = False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function
    Public Function DsRecorrerCodigo(ByVal codEmpresa As Long) As DataTable
        ' The same DataTable instance is returned on every call, so its rows are cleared first. On
        ' a query error the exception is swallowed and the table comes back empty.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODSUBZONA FROM SUBZONACLIENTE WHERE " & _
                        "CODEMPRESA = " & codEmpresa & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function
    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' RTRIM removes the trailing spaces from both columns before they are returned.
        sql = "SELECT RTRIM(NUMSUBZONA) AS NUMSUBZONA, RTRIM(DESSUBZONA) AS DESSUBZONA FROM SUBZONACLIENTE WHERE " & _
                        "CODSUBZONA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

End Class
