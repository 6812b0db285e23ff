''' <summary>
''' Tests SubzonaClientes against the database of connection string "BD", checking both the
''' SUBZONACLIENTE rows it leaves and the AUDITORIA rows written with them. Each test calls
''' Insertar, Modificar, Eliminar or the DsRecorrer queries, then reads back with Filas through
''' Subzona and Auditada, which see only the rows of this test's company.
''' </summary>
Public Class SubzonaClientesTests
    ' Each test makes its calls one after another on one instance, as a calling program does.
    ReadOnly subzonas As New SentSubzonaClientes.SubzonaClientes
    ' Each test works on companies of its own, so the rows of other tests and runs don't count.
    ReadOnly empresa As Long = Now.Ticks Mod 1000000000000

    Shared Function Filas(ByVal sql As String, Optional ByVal valor As Object = "") As DataTable
        Filas = New DataTable
        Using da As New SqlDataAdapter(sql, ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            da.SelectCommand.Parameters.AddWithValue("@VALOR", valor)
            da.Fill(Filas)
        End Using
    End Function

    Function Subzona(ByVal fila As Integer) As Object()
        ' Ordered by CODSUBZONA, so row 0 is this company's lowest code; columns are code, code
        ' text, description, user, company, then a column Modificar changes.
        Return Filas("SELECT * FROM SUBZONACLIENTE WHERE CODEMPRESA = @VALOR ORDER BY CODSUBZONA", empresa).Rows(fila).ItemArray
    End Function

    Function Auditada(ByVal fila As Integer) As IEnumerable(Of Object)
        ' Ordered by FECGRA, so row 2 is the third write after InsertarDos's two inserts; Take(7)
        ' keeps TABLA through CODUSUARIO.
        Return Filas("SELECT * FROM AUDITORIA WHERE CODEMPRESA = @VALOR ORDER BY FECGRA", empresa).Rows(fila).ItemArray.Take(7)
    End Function

    Shared Function Codigos(ByVal dt As DataTable) As Object()
        Return dt.Rows.Cast(Of DataRow).Select(Function(fila) fila(0)).ToArray()
    End Function

    Function InsertarDos() As Object()
        subzonas.Insertar("01", "NORTE", 3, empresa)
        ' Trailing spaces here let the DsRecorrerDescripcion test show they come back trimmed.
        subzonas.Insertar("02  ", "SUR  ", 3, empresa)
        Return {Subzona(0)(0), Subzona(1)(0)}
    End Function

    <Fact>
    Sub InsertarDaElMayorCodigoDeTodasLasEmpresasMasUno()
        ' If the highest code is 40, the other company's insert gets 41 and this one 42, so codes
        ' count across all companies.
        Dim mayor As Decimal = Filas("SELECT ISNULL(MAX(CODSUBZONA), 0) FROM SUBZONACLIENTE").Rows(0)(0)
        Assert.True(subzonas.Insertar("01", "NORTE", 3, empresa + 1))
        Assert.True(subzonas.Insertar("02", "SUR", 4, empresa))
        Assert.Equal({mayor + 2, "02", "SUR", 4D, CDec(empresa)}, Subzona(0).Take(5))
        Assert.Equal({"SubZona Cliente", "02", "SUR", 1D, 0D, 0D, 4D}, Auditada(0))
    End Sub

    <Fact>
    Sub ModificarCambiaSoloDescripcionUsuarioYFecha()
        Dim codigo = InsertarDos()
        Dim antes = {Subzona(0), Subzona(1)}
        Assert.True(subzonas.Modificar(codigo(0), "01", "OESTE", 5, empresa))
        Assert.Equal({codigo(0), "01", "OESTE", 5D, CDec(empresa)}, Subzona(0).Take(5))
        ' The value before Modificar differs from the one after.
        Assert.NotEqual(antes(0)(5), Subzona(0)(5))
        Assert.Equal(antes(1), Subzona(1))
        Assert.Equal({"SubZona Cliente", "01", "OESTE", 0D, 1D, 0D, 5D}, Auditada(2))
    End Sub

    <Fact>
    Sub EliminarBorraSoloSuFila()
        Dim codigo = InsertarDos()
        Assert.True(subzonas.Eliminar(codigo(0), "01", "NORTE", 5, empresa))
        ' With the first row gone, the second becomes row 0.
        Assert.Equal(codigo(1), Subzona(0)(0))
        Assert.Equal({"SubZona Cliente", "01", "NORTE", 0D, 0D, 1D, 5D}, Auditada(2))
    End Sub

    <Fact>
    Sub DsRecorrerCodigoDaSoloLosCodigosDeLaEmpresa()
        subzonas.Insertar("03", "ESTE", 3, empresa + 1)
        Dim codigo = InsertarDos()
        ' The other company's row is left out.
        Assert.Equal(codigo, Codigos(subzonas.DsRecorrerCodigo(empresa)))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcionDaLosValoresSinEspaciosAlFinal()
        Dim codigo = InsertarDos()
        Assert.Equal({"01", "NORTE"}, subzonas.DsRecorrerDescripcion(codigo(0)).Rows(0).ItemArray)
        ' Single also shows that only one row comes back.
        Assert.Equal({"02", "SUR"}, subzonas.DsRecorrerDescripcion(codigo(1)).Rows.Cast(Of DataRow).Single().ItemArray)
    End Sub

    <Fact>
    Sub NothingSeGuardaComoCadenaVacia()
        Assert.True(subzonas.Insertar(Nothing, Nothing, 3, empresa))
        Assert.Equal({"", ""}, Subzona(0).Skip(1).Take(2))
    End Sub

    <Fact>
    Sub InsertarSinAuditoriaDevuelveFalseYNoDejaFila()
        Dim esquema = IO.File.ReadAllText("../../../../src/Esquema.sql")
        ' Without AUDITORIA the audit write fails, and Insertar must return False.
        Filas("DROP TABLE AUDITORIA")
        Try
            Assert.False(subzonas.Insertar("01", "NORTE", 3, empresa))
        Finally
            ' Recreates the table from its CREATE statement in the schema file.
            Filas(esquema.Substring(esquema.IndexOf("CREATE TABLE AUDITORIA")))
        End Try
        ' No row stays, so Rows(0) throws.
        Assert.Throws(Of IndexOutOfRangeException)(Function() Subzona(0))
    End Sub
End Class
