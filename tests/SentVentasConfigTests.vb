' Runs the jobs against the SQL Server stand-in (stubs/sqlserver.py) and its sample rows. Each test
' uses companies of its own, so the tests don't see each other's rows.
Public Class SentVentasConfigTests

    ''' <summary>
    ''' xUnit builds a new instance of the test class for each test, so each test gets its own
    ''' SentVentasConfig object.
    ''' </summary>
    Dim config As New Global.SentVentasConfig.SentVentasConfig

    ' Inserts a configuration with branch 1, comprobantes 1 and 2 and dates as dd/mm/yyyy, and
    ' returns its code: the largest that DsRecorrerCodigo lists for the company.
    Private Function Alta(ByVal empresa As Long, ByVal cliente As String, ByVal vencimiento As String) As Long
        ' The due date (first argument) also keys the audit lookup in Auditorias, so tests that
        ' read audit rows each pass a due date no other test uses.
        Assert.True(config.Insertar(vencimiento, "5", "S", "N", "N", 1, 2, 3, 4, cliente, 7, empresa, 5, 1, 2, "123", _
                                    "31/12/2027", 1, "01/02/2026", "28/02/2026"))
        Dim codigos As DataTable = config.DsRecorrerCodigo(empresa)
        Return codigos.Rows(codigos.Rows.Count - 1)("CodConfig")
    End Function

    Private Function Consulta(ByVal sql As String) As DataTable
        Dim tabla As New DataTable
        ' Reads the tables directly on a connection of its own, so checks such as IS NULL see the
        ' stored values rather than the formatting of the jobs' queries.
        Using sqlc As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            Dim da As New SqlDataAdapter(sql, sqlc)
            da.Fill(tabla)
        End Using
        Return tabla
    End Function

    Const FechasNulas As String = "FECHAVALIDEZ IS NULL AND FECHADESDE IS NULL AND FECHAHASTA IS NULL"

    ' The audit rows whose second description starts with this due date.
    Private Function Auditorias(ByVal vencimiento As String) As DataTable
        ' The trailing ' -' keeps a due date from matching a longer one: for '30', text starting
        ' 'Vencimiento Factura = 300 -' does not match.
        Return Consulta("SELECT * FROM AUDITORIA WHERE DESCRIPCION2 LIKE 'Vencimiento Factura = " & vencimiento & " -%'")
    End Function

    <Fact>
    Public Sub Insertar_GuardaLaFilaYUnaAuditoriaDeAlta()
        ' Client '2' resolves to Ana Gomez in the row, while the audit text names it Gomez Ana.
        Dim codigo As Long = Alta(1, "2", "30")

        Dim fila As DataRow = config.DsRecorrerDescripcion(codigo, 1).Rows(0)
        Assert.Equal("30", fila("VENCIMIENTOFACTURA"))
        Assert.Equal("Ana Gomez", fila("DESCRIPCIONCLIENTE"))
        Dim auditoria As DataTable = Auditorias("30")
        Assert.Equal(1, auditoria.Rows.Count)
        ' ALTA 1 and MODIFICACION 0 mark an insert; the Modificar test expects the opposite pair.
        Assert.Equal({"Configuración de Stock", "Casa Central", "Factura = Factura - Boleta = Boleta", "1", "0"}, _
                     {auditoria.Rows(0)("FORMULARIO"), auditoria.Rows(0)("SUCURSAL"), auditoria.Rows(0)("DESCRIPCION1"), _
                      CStr(auditoria.Rows(0)("ALTA")), CStr(auditoria.Rows(0)("MODIFICACION"))})
        Assert.EndsWith("Clientes Generales = Gomez Ana", auditoria.Rows(0)("DESCRIPCION2"))

        ' Empty dates are stored as NULL, not as text that SQL Server would take for 01/01/1900.
        Assert.True(config.Insertar("31", "5", "S", "N", "N", 1, 2, 3, 4, "0", 7, 7, 5, 1, 2, "123", "", 1, "", ""))
        ' Company 7 is inserted into only here, so exactly one of its rows must have all three
        ' dates NULL.
        Assert.Equal(1, Consulta("SELECT CODCONFIG FROM VENTASCONFIG WHERE CODEMPRESA = 7 AND " & FechasNulas).Rows.Count)
    End Sub

    <Fact>
    Public Sub Modificar_CambiaSoloLaFilaDeSuEmpresaYAudita()
        Dim codigo As Long = Alta(1, "0", "40")
        Assert.True(config.Modificar(codigo, "45", "10", "N", "S", 0, 0, 0, 0, "S", "1", 7, 1, 0, 2, 1, "999", _
                                     "01/01/2028", 2, "01/03/2026", "31/03/2026"))
        Dim fila As DataRow = config.DsRecorrerDescripcion(codigo, 1).Rows(0)
        ' Client '1' reads back as Juan Perez, and FECHADESDE comes back as dd/mm/yyyy text.
        Assert.Equal({"45", "Juan Perez", "999", "01/03/2026"}, _
                     {fila("VENCIMIENTOFACTURA"), fila("DESCRIPCIONCLIENTE"), fila("NROTIMBRADO"), fila("FECHADESDE")})
        Dim auditoria As DataTable = Auditorias("45")
        Assert.Equal(1, auditoria.Rows.Count)
        Assert.Equal({"Sucursal Norte", "Factura = Boleta - Boleta = Factura", "0", "1"}, _
                     {auditoria.Rows(0)("SUCURSAL"), auditoria.Rows(0)("DESCRIPCION1"), _
                      CStr(auditoria.Rows(0)("ALTA")), CStr(auditoria.Rows(0)("MODIFICACION"))})
        Assert.EndsWith("Clientes Generales = Perez Juan", auditoria.Rows(0)("DESCRIPCION2"))

        ' Another company's code: nothing changes, and it still returns True.
        Assert.True(config.Modificar(codigo, "50", "10", "N", "S", 0, 0, 0, 0, "S", "1", 7, 2, 0, 2, 1, "999", _
                                     "01/01/2028", 2, "01/03/2026", "31/03/2026"))
        ' Still 45: the call with company 2 left the company 1 row untouched.
        Assert.Equal("45", config.DsRecorrerDescripcion(codigo, 1).Rows(0)("VENCIMIENTOFACTURA"))

        Assert.True(config.Modificar(codigo, "45", "10", "N", "S", 0, 0, 0, 0, "S", "1", 7, 1, 0, 2, 1, "999", "", 2, "", ""))
        ' Empty dates passed to Modificar are stored as NULL too, as with Insertar.
        Assert.Equal(1, Consulta("SELECT CODCONFIG FROM VENTASCONFIG WHERE CODCONFIG = " & codigo & " AND " & FechasNulas).Rows.Count)
    End Sub

    <Fact>
    Public Sub Eliminar_BorraElCodigoYNadaConUnCodigoVacio()
        Dim codigo As Long = Alta(3, "0", "60")
        ' An empty code returns True and deletes nothing, as the count of 1 for company 3 shows.
        Assert.True(config.Eliminar(""))
        Assert.Equal(1, config.DsRecorrerCodigo(3).Rows.Count)
        Assert.True(config.Eliminar(CStr(codigo)))
        Assert.Equal(0, config.DsRecorrerCodigo(3).Rows.Count)
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_ListaLosCodigosDeLaEmpresaYCadaAltaSumaUnoAlMayor()
        Dim primero As Long = Alta(4, "0", "70")
        Dim otraEmpresa As Long = Alta(5, "0", "70")
        Dim segundo As Long = Alta(4, "0", "70")
        ' Codes are one above the largest in the whole table, not per company: if primero is 10,
        ' company 5 gets 11 and company 4's next insert 12.
        Assert.Equal({primero + 1, primero + 2}, {otraEmpresa, segundo})
        Dim codigos As DataTable = config.DsRecorrerCodigo(4)
        ' Rows come back in ascending code order, which Alta relies on to take its code from the
        ' last row.
        Assert.Equal({primero, segundo}, {codigos.Rows(0)("CodConfig"), codigos.Rows(1)("CodConfig")})
        Assert.Equal(2, codigos.Rows.Count)
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_MuestraFechasDdMmAaaaYElClienteNuloComoCero()
        Dim codigo As Long = Alta(6, "0", "80")
        Dim fila As DataRow = config.DsRecorrerDescripcion(codigo, 6).Rows(0)
        ' CODCLIENTE reads 0 although the column holds NULL, and CARGA is the 4 Alta passes.
        Assert.Equal({"0", "01/02/2026", "28/02/2026", "31/12/2027", "123", "4"}, _
                     {CStr(fila("CODCLIENTE")), fila("FECHADESDE"), fila("FECHAHASTA"), fila("FECHAVALIDEZ"), _
                      fila("NROTIMBRADO"), CStr(fila("CARGA"))})
        Assert.Equal(1, Consulta("SELECT CODCONFIG FROM VENTASCONFIG WHERE CLIENTE IS NULL AND CODCONFIG = " & codigo).Rows.Count)
    End Sub

End Class
