' Adds, changes, deletes and reads rows of the VENTASCONFIG table for a company. Each write runs
' on one SqlConnection inside a named ReadCommitted transaction. Insertar and Modificar send text
' settings and dates as parameters, through ValorSql. Numeric codes are joined into the SQL text.
' Both then write an audit record on the same command, so it commits or rolls back with the
' change. Every method reuses the class-level cmd, sqlc, myTrans, sql and da fields, so calls on
' one instance must not overlap, and the read methods return DataTables owned by the instance.
Imports System.Data.SqlClient
Public Class SentVentasConfig

    Dim ser As New BD.ABD
    Dim sentFuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Every method uses this one command and resets CommandText before use. The write methods also
    ''' clear its parameters and point its Transaction at the current myTrans.
    ''' </summary>
    Dim cmd As New SqlCommand
    Dim sqlc As New SqlConnection
    ''' <summary>
    ''' Holds only the transaction of the latest write call; each write method replaces it.
    ''' </summary>
    Dim myTrans As SqlTransaction
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim sql As String
    ''' <summary>
    ''' Returned to callers by reference and cleared on the next call, so a table a caller kept is
    ''' emptied and refilled when DsRecorrerCodigo runs again; dtDescripcion behaves the same way.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dtCargarCiudad As DataTable
    Dim CodVentasConfig As String

    ''' <summary>
    ''' Sends Nothing, empty text or "NULL" in any casing as DBNull.Value, so the column is stored
    ''' as SQL NULL. Any other text passes through unchanged: "30" is sent as "30", while "null"
    ''' becomes DBNull.
    ''' </summary>
    Private Function ValorSql(ByVal texto As String) As Object
        If String.IsNullOrEmpty(texto) OrElse String.Equals(texto, "NULL", StringComparison.OrdinalIgnoreCase) Then
            Return DBNull.Value
        End If
        Return texto
    End Function

    ''' <summary>
    ''' Permite realizar el alta general de la configuracion de ventas.
    ''' </summary>
    Public Function Insertar(ByVal vencimientoFactura As String, ByVal PorcientoDescuento As String, _
                                ByVal ControlDeLimite As String, ByVal modificaPrecio As String, ByVal stockNegativo As String, _
                                ByVal simcard As Long, ByVal tarjetas As Long, ByVal esn As Long, _
                                ByVal cargaexpres As Long, ByVal cliente As String, ByVal CodUsuario As Long, ByVal CodEmpresa As Long, _
                                ByVal ManoObra As Long, ByVal Comprobante As Long, ByVal Ticket As Long, ByVal nrotimbrado As String, _
                                ByVal fechavalides As String, ByVal codSucursal As Long, ByVal FECHADESDE As String, ByVal FECHAHASTA As String) As Boolean
        ' The connection is opened and the transaction begun before the Try, so an exception from
        ' either reaches the caller without the message box or the Finally close.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarVentasConfig")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        ' The new key is the current maximum CodConfig plus one: a maximum of 7 gives 8. It
        ' shadows the class field of the same name.
        Dim CodVentasConfig As Long = sentFuncion.Maximo("CodConfig", "VentasConfig") + 1

        ' A client code of "0" is turned into "NULL" so ValorSql stores CLIENTE as NULL. This
        ' "NULL" text is also what Descripcion_Tabla receives for the audit line.
        If cliente = "0" Then cliente = "NULL"

        Try

            sql = ""
            ' User, company, key and the Long codes are joined in as literals, and FECGRA takes
            ' the server's GETDATE(). The text settings and dates are bound as the parameters
            ' below.
            sql = "INSERT INTO VENTASCONFIG(CODUSUARIO, CODEMPRESA, CODCONFIG, VENCIMIENTOFACTURA, PORCIENTODESCUENTO, CONTROLLIMITE, MODIFICAPRECIO, STOCKNEGATIVO, SIMCARD, TARJETAS, ESN, CLIENTE,CARGAEXPRES,MANOOBRA,RANGOCOMPROBANTE,RANGOTICKET,NROTIMBRADO,FECHAVALIDEZ, FECGRA,FechaDesde,FechaHasta) " & _
                    "VALUES (" & CodUsuario & ", " & CodEmpresa & ", " & CodVentasConfig & ", @VencimientoFactura, @PorcientoDescuento" & _
                    ", @ControlLimite, @ModificaPrecio, @StockNegativo," & _
                    simcard & "," & tarjetas & "," & esn & ", @Cliente," & cargaexpres & "," & ManoObra & "," & Comprobante & "," & Ticket & ",@NroTimbrado,@FechaValidez, GETDATE(),@FechaDesde,@FechaHasta)"

            cmd.CommandText = sql
            ' The command is shared, so parameters from an earlier call are removed and only this
            ' statement's values are sent.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@VencimientoFactura", ValorSql(vencimientoFactura))
            cmd.Parameters.AddWithValue("@PorcientoDescuento", ValorSql(PorcientoDescuento))
            cmd.Parameters.AddWithValue("@ControlLimite", ValorSql(ControlDeLimite))
            cmd.Parameters.AddWithValue("@ModificaPrecio", ValorSql(modificaPrecio))
            cmd.Parameters.AddWithValue("@StockNegativo", ValorSql(stockNegativo))
            cmd.Parameters.AddWithValue("@Cliente", ValorSql(cliente))
            ' Unlike the dates, the number goes without ValorSql: Nothing is sent as an empty
            ' string, not DBNull, and the text "NULL" as written.
            cmd.Parameters.AddWithValue("@NroTimbrado", If(nrotimbrado, ""))
            cmd.Parameters.AddWithValue("@FechaValidez", ValorSql(fechavalides))
            cmd.Parameters.AddWithValue("@FechaDesde", ValorSql(FECHADESDE))
            cmd.Parameters.AddWithValue("@FechaHasta", ValorSql(FECHAHASTA))
            cmd.ExecuteNonQuery()
            ' Cleared again so the audit call receives the command with no parameters left from
            ' the insert.
            cmd.Parameters.Clear()


            'Auditoria
            'PARAMETROS USADOS PARA EL ALTA COMPLETA, SIMPLEMENTE INSERTAR DESCRIPCION: DE USUARIO 
            ' Composicion de Tabla !!!
            auditoria.InsertarMovimiento("Configuración de Stock", _
            sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, CodEmpresa), _
            "Factura = " & sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", Comprobante, CodEmpresa) & " - Boleta = " & sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", Ticket, CodEmpresa), _
            "Vencimiento Factura = " & vencimientoFactura & " - % Desc. = " & PorcientoDescuento & " - Clientes Generales = " & sentFuncion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", cliente, CodEmpresa), _
            "Control Limite = " & ControlDeLimite & " - Modificar Precio = " & modificaPrecio & " - Stock Negativo = " & stockNegativo, _
            0, 0, Now.ToShortDateString, Now.ToShortDateString, " ", 0, 0, 1, 0, 0, CodUsuario, CodEmpresa, cmd)

            ' Reached only if the insert and the audit call both succeeded.
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                ' Rolls back by the name given in BeginTransaction. If the rollback itself fails,
                ' as when the server has already rolled back (a deadlock, say), the first error is
                ' still shown below.
                myTrans.Rollback("InsertarVentasConfig")
            Catch ex2 As Exception
            End Try
            ' Callers see only False; the full exception text goes to the user.
            MsgBox(ex.ToString)
            Return False

        Finally
            ' Runs after Return True and after Return False alike, so the connection is closed
            ' whether the Try succeeded or failed.
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Esta funcion permite modificar las configuraciones generales para las ventas.
    ''' </summary>
    Public Function Modificar(ByVal Codigo_de_VentasConfig As Long, ByVal Vencimiento_de_Factura As String, ByVal Porciento_de_Descuento As String, _
                                 ByVal Control_de_Limite As String, ByVal modifica_precio As String, ByVal simcard As Long, ByVal tarjetas As Long, ByVal esn As Long, ByVal cargaexpres As Long, ByVal stock_negativo As String, _
                                 ByVal cliente As String, ByVal Codigo_De_Usuario As Long, ByVal Codigo_De_Empresa As Long, ByVal ManoObra As Long, ByVal comprobante As Long, ByVal ticket As Long, ByVal nrotimbrado As String, _
                                 ByVal fechavalides As String, ByVal codSucursal As Long, ByVal FECHADESDE As String, ByVal FECHAHASTA As String) As Boolean
        ' Uses the same shared-command and transaction pattern as Insertar. Opening and beginning
        ' also happen outside the Try.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarVentasConfig")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        ' Same "0" to "NULL" mapping as in Insertar, so clearing the client stores NULL.
        If cliente = "0" Then cliente = "NULL"

        Try

            sql = ""
            ' Only the row matching both CODCONFIG and CODEMPRESA changes. If none match,
            ' ExecuteNonQuery affects zero rows, the audit record is still written, and the method
            ' commits and returns True.
            sql = "UPDATE VENTASCONFIG SET VENCIMIENTOFACTURA = @VencimientoFactura, PORCIENTODESCUENTO = @PorcientoDescuento, CONTROLLIMITE = @ControlLimite" & _
                    ", MODIFICAPRECIO = @ModificaPrecio, STOCKNEGATIVO = @StockNegativo" & _
                    ", CODUSUARIO = " & Codigo_De_Usuario & _
                    ", SIMCARD = " & simcard & _
                    ", TARJETAS = " & tarjetas & _
                    ", ESN = " & esn & _
                    ", CARGAEXPRES = " & cargaexpres & _
                    ",CLIENTE = @Cliente" & _
                    " , MANOOBRA = " & ManoObra & ", RANGOCOMPROBANTE = " & comprobante & _
                    ",RANGOTICKET = " & ticket & _
                    ",NROTIMBRADO = @NroTimbrado, FECHAVALIDEZ = @FechaValidez" & _
                    ", FechaDesde = @FechaDesde, FechaHasta = @FechaHasta, FECGRA = GETDATE() WHERE CODCONFIG = " & Codigo_de_VentasConfig & " AND CODEMPRESA = " & Codigo_De_Empresa & " "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@VencimientoFactura", ValorSql(Vencimiento_de_Factura))
            cmd.Parameters.AddWithValue("@PorcientoDescuento", ValorSql(Porciento_de_Descuento))
            cmd.Parameters.AddWithValue("@ControlLimite", ValorSql(Control_de_Limite))
            cmd.Parameters.AddWithValue("@ModificaPrecio", ValorSql(modifica_precio))
            cmd.Parameters.AddWithValue("@StockNegativo", ValorSql(stock_negativo))
            cmd.Parameters.AddWithValue("@Cliente", ValorSql(cliente))
            cmd.Parameters.AddWithValue("@NroTimbrado", If(nrotimbrado, ""))
            cmd.Parameters.AddWithValue("@FechaValidez", ValorSql(fechavalides))
            cmd.Parameters.AddWithValue("@FechaDesde", ValorSql(FECHADESDE))
            cmd.Parameters.AddWithValue("@FechaHasta", ValorSql(FECHAHASTA))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            'Auditoria
            'PARAMETROS USADOS PARA EL ALTA COMPLETA, SIMPLEMENTE INSERTAR DESCRIPCION: DE USUARIO 
            ' Composicion de Tabla !!!
            auditoria.InsertarMovimiento("Configuración de Stock", _
            sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, Codigo_De_Empresa), _
            "Factura = " & sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", comprobante, Codigo_De_Empresa) & " - Boleta = " & sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", ticket, Codigo_De_Empresa), _
            "Vencimiento Factura = " & Vencimiento_de_Factura & " - % Desc. = " & Porciento_de_Descuento & " - Clientes Generales = " & sentFuncion.Descripcion_Tabla("RTRIM(APELLIDO) + ' ' + RTRIM(NOMBRE)", "CLIENTES", "CODCLIENTE", cliente, Codigo_De_Empresa), _
            "Control Limite = " & Control_de_Limite & " - Modificar Precio = " & modifica_precio & " - Stock Negativo = " & stock_negativo, _
            0, 0, Now.ToShortDateString, Now.ToShortDateString, " ", 0, 0, 0, 1, 0, Codigo_De_Usuario, Codigo_De_Empresa, cmd)

            myTrans.Commit()
            Return True

        Catch ex As Exception
            ' Unlike Insertar, the message is shown before the rollback is tried.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ModificarVentasConfig")
            Catch ex2 As Exception
                ' This check and the line after the Try both return False, so a failed rollback
                ' ends the same way as a successful one.
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Esta funcion permite eliminar la configuracion general de ventas realizada por el usuario.
    ''' </summary>
    Public Function Eliminar(ByVal Codigo_De_VentasConfig As String) As Boolean
        ' Deletes by CODCONFIG alone, with no company filter, and writes no audit record.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarVentasConfig")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM VentasConfig WHERE CODConfig = @CodConfig "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' The code arrives as text. Empty text or "NULL" becomes DBNull, and comparing
            ' CODCONFIG with NULL matches no row, so nothing is deleted yet the commit succeeds
            ' and True is returned.
            cmd.Parameters.AddWithValue("@CodConfig", ValorSql(Codigo_De_VentasConfig))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            myTrans.Commit()
            Return True

        Catch ex As Exception

            ' No message is shown on failure here; the caller only gets False.
            Try
                myTrans.Rollback("EliminarVentasConfig")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Esta funcion traera todos los codigos de la configuracione de ventas realizadas.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        ' Fill appends to a table that already has rows, so clearing first keeps repeated calls
        ' from listing the codes twice.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' codigo is the company code; the codes come back in ascending order.
        sql = "SELECT CodConfig FROM VentasConfig WHERE CodEmpresa = " & codigo & " ORDER BY CodConfig"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            ' On error the message box appears, and the cleared, possibly partly filled table is
            ' still returned.
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo

    End Function

    ''' <summary>
    ''' Esta funcion permite listar todas las descripciones de la configuracion general de ventas.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigoVentasConfig As Long, ByVal codEmpresa As Long) As DataTable

        ' Cleared for the same reason as dtCodigo, so the table holds only this query's rows.
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' ISNULL turns missing values into 0 or empty text, so a config without a client returns
        ' CODCLIENTE 0. That matches the "0" the write methods turn into NULL. Dates come back as
        ' day/month/year text through style 103, or empty when NULL.
        sql = " SELECT RTRIM(V.VENCIMIENTOFACTURA) AS VENCIMIENTOFACTURA, " & _
              " V.PORCIENTODESCUENTO AS PORCIENTODESCUENTO, " & _
              " V.CONTROLLIMITE AS CONTROLLIMITE , " & _
              " V.MODIFICAPRECIO AS MODIFICAPRECIO, " & _
              " V.STOCKNEGATIVO AS STOCKNEGATIVO, " & _
              " ISNULL(V.CLIENTE,0) AS CODCLIENTE, " & _
              " RTRIM(ISNULL(NUMCLIENTE, '')) AS NUMCLIENTE, " & _
              " RTRIM(ISNULL(NOMBRE, '')) + ' '+ RTRIM(ISNULL(APELLIDO,'')) AS DESCRIPCIONCLIENTE, " & _
              " ISNULL(V.SIMCARD, 0) AS SIMCARD, ISNULL(V.TARJETAS, 0) AS TARJETAS, ISNULL(V.ESN, 0) AS ESN, " & _
              " ISNULL(V.CARGAEXPRES,0) AS CARGA, " & _
              " ISNULL(V.MANOOBRA,0) AS MANOOBRA, " & _
              " ISNULL(V.RANGOCOMPROBANTE,0) AS CODCOMPROBANTE, " & _
              " ISNULL(V.RANGOTICKET,0) AS TICKET, " & _
              " ISNULL(V.NROTIMBRADO,'') AS NROTIMBRADO, " & _
              " ISNULL((CONVERT(VARCHAR(10),V.FechaDesde,103)),'') AS FECHADESDE ," & _
              " ISNULL((CONVERT(VARCHAR(10),V.FechaHasta,103)),'') AS FECHAHASTA, " & _
              " ISNULL((CONVERT(VARCHAR(10),V.FechaValidez,103)),'') AS FECHAVALIDEZ " & _
              " FROM VENTASCONFIG V " & _
              " LEFT OUTER JOIN CLIENTES C ON V.CLIENTE = C.CODCLIENTE WHERE V.CODCONFIG = " & codigoVentasConfig & _
              "  AND V.CODEMPRESA = " & codEmpresa & ""

        ' Callers read the columns by the aliases above. Because of the LEFT OUTER JOIN, a config
        ' whose client is missing still returns a row: NUMCLIENTE is empty and DESCRIPCIONCLIENTE
        ' is a single space, since RTRIM('') + ' ' + RTRIM('') gives ' '.
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' Returns the same instance each call, with no rows if nothing matched or the query
        ' failed.
        Return dtDescripcion
    End Function

End Class
