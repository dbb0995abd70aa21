Namespace Global.BD
    ''' <summary>
    ''' Abre y cierra las conexiones con la base de datos que el programa nombra "BD" en su archivo
    ''' de configuracion.
    ''' </summary>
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
