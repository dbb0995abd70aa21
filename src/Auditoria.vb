Namespace Global.SentAuditoria
    ''' <summary>
    ''' Registra en AUDITORIA lo que se hace en cada pantalla.
    ''' </summary>
    Public Class Auditoria

        ''' <summary>
        ''' Inserta un movimiento con el comando del llamador, dentro de su transaccion, y limpia
        ''' despues sus parametros. Las marcas alta y modificacion dicen que se hizo.
        ''' </summary>
        Public Sub InsertarMovimiento(ByVal formulario As String, ByVal sucursal As String, ByVal descripcion1 As String, _
                                      ByVal descripcion2 As String, ByVal descripcion3 As String, ByVal numero1 As Long, _
                                      ByVal numero2 As Long, ByVal fecha1 As String, ByVal fecha2 As String, ByVal observacion As String, _
                                      ByVal marca1 As Integer, ByVal marca2 As Integer, ByVal alta As Integer, ByVal modificacion As Integer, _
                                      ByVal marca5 As Integer, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
            Dim nombres() As String = {"Formulario", "Sucursal", "Descripcion1", "Descripcion2", "Descripcion3", "Numero1", "Numero2", _
                                       "Fecha1", "Fecha2", "Observacion", "Marca1", "Marca2", "Alta", "Modificacion", "Marca5", _
                                       "CodUsuario", "CodEmpresa"}
            Dim valores() As Object = {formulario, sucursal, descripcion1, descripcion2, descripcion3, numero1, numero2, _
                                       fecha1, fecha2, observacion, marca1, marca2, alta, modificacion, marca5, codUsuario, codEmpresa}
            cmd.CommandText = "INSERT INTO AUDITORIA(" & String.Join(", ", nombres) & ", FECGRA) VALUES (@" & _
                              String.Join(", @", nombres) & ", GETDATE())"
            cmd.Parameters.Clear()
            For i As Integer = 0 To nombres.Length - 1
                cmd.Parameters.AddWithValue("@" & nombres(i), valores(i))
            Next
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
        End Sub

    End Class
End Namespace
