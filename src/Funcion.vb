Namespace Global.Funcion
    ''' <summary>
    ''' Consultas generales de las sentencias. Cada una usa su propia conexion, fuera de la
    ''' transaccion del llamador.
    ''' </summary>
    Public Class Funcion

        Dim ser As New BD.ABD

        ''' <summary>
        ''' Devuelve el mayor valor del campo en la tabla, o 0 si la tabla no tiene filas.
        ''' </summary>
        Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
            Return CLng(Consultar("SELECT ISNULL(MAX(" & campo & "), 0) FROM " & tabla, New SqlCommand))
        End Function

        ''' <summary>
        ''' Devuelve la descripcion (una columna o una expresion) de la fila de la tabla cuyo codigo
        ''' es el dado, en la empresa dada, o "" si no la hay. El codigo "NULL" no coincide con
        ''' ninguna fila.
        ''' </summary>
        Public Function Descripcion_Tabla(ByVal campoDescripcion As String, ByVal tabla As String, ByVal campoCodigo As String, _
                                          ByVal codigo As Object, ByVal codEmpresa As Long) As String
            Dim cmd As New SqlCommand
            cmd.Parameters.AddWithValue("@Codigo", If(CStr(codigo) = "NULL", DBNull.Value, codigo))
            cmd.Parameters.AddWithValue("@CodEmpresa", codEmpresa)
            Return Convert.ToString(Consultar("SELECT " & campoDescripcion & " FROM " & tabla & " WHERE " & campoCodigo & _
                                              " = @Codigo AND CODEMPRESA = @CodEmpresa", cmd))
        End Function

        Private Function Consultar(ByVal sql As String, ByVal cmd As SqlCommand) As Object
            Dim sqlc As New SqlConnection
            ser.Abrir(sqlc)
            Try
                cmd.Connection = sqlc
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            Finally
                ser.Cerrar(sqlc)
            End Try
        End Function

    End Class
End Namespace
