' Runs each job of SentVentasConfig once, for company 1 of the sample rows in stubs/Datos.sql.
Module Ejemplo

    Sub Main()
        Dim config As New SentVentasConfig.SentVentasConfig
        Console.WriteLine("Insertar: " & config.Insertar("30", "5", "S", "N", "N", 1, 0, 0, 1, "2", 1, 1, 1, 1, 2, "4567", _
                                                         "31/12/2027", 1, "01/01/2026", "31/12/2026"))
        Dim codigos As DataTable = config.DsRecorrerCodigo(1)
        ' The inserted row is taken as the last one listed: codes come back in ascending order and
        ' each insert takes one above the largest, so with no other inserts running, the newest
        ' row ends the table.
        Dim codigo As Long = codigos.Rows(codigos.Rows.Count - 1)("CodConfig")
        Mostrar("DsRecorrerCodigo", codigos)
        Mostrar("DsRecorrerDescripcion", config.DsRecorrerDescripcion(codigo, 1))
        Console.WriteLine("Modificar: " & config.Modificar(codigo, "60", "10", "N", "S", 1, 0, 0, 1, "S", "1", 1, 1, 1, 1, 2, "4567", _
                                                           "31/12/2028", 2, "01/01/2027", "31/12/2027"))
        Mostrar("DsRecorrerDescripcion", config.DsRecorrerDescripcion(codigo, 1))
        ' Eliminar takes the code as text, hence CStr; listing again afterwards shows the row
        ' gone.
        Console.WriteLine("Eliminar: " & config.Eliminar(CStr(codigo)))
        Mostrar("DsRecorrerCodigo", config.DsRecorrerCodigo(1))
    End Sub

    Sub Mostrar(ByVal trabajo As String, ByVal tabla As DataTable)
        ' Prints a row count first, so an empty result still shows 0 fila(s).
        Console.WriteLine(trabajo & ": " & tabla.Rows.Count & " fila(s)")
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine("  " & String.Join(", ", Array.ConvertAll(fila.ItemArray, Function(valor) CStr(valor))))
        Next
    End Sub

End Module
