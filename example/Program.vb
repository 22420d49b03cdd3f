' Uses Auditoria as a caller does: example/Datos.sql holds the rows it needs.
' dotnet run --project example -- "Server=127.0.0.1,14330;User ID=sa;Password=x"
Module Program
    Sub Main(args As String())
        ' Funciones opens its own connections with this string through ABD, so it must be set
        ' before the first Auditoria call.
        BD.ABD.CadenaConexion = args(0)
        Dim auditoria As New Auditoria(New FnFE.Funciones)
        ' Day text in dd/MM/yyyy, the form the day queries are filtered with and that they return.
        Dim hoy = Date.Now.ToString("dd/MM/yyyy")
        Using cn As New SqlConnection(args(0))
            cn.Open()
            ' Both records go through this one command and transaction; the commit makes them
            ' visible to the reads below, which use other connections.
            Dim tr = cn.BeginTransaction()
            Dim cmd As New SqlCommand With {.Connection = cn, .Transaction = tr}
            auditoria.InsertarTabla("CLIENTES", "15", "Cliente Modelo SA", 1, 0, 0, 1, 1, cmd)
            auditoria.InsertarMovimiento("FACTURA", "1", "A", "0001-00000015", "PESOS", "1", "1", hoy, hoy,
                                         "Contado", "1500.00", "2 lineas", 1, 0, 0, 2, 1, cmd)
            tr.Commit()
        End Using
        Mostrar("Dias", auditoria.DsRecorrerCodigoTablas(1))
        Mostrar("Tablas del " & hoy, auditoria.DsRecorrerDescripcionTablas(hoy, 1))
        Mostrar("Movimientos del " & hoy, auditoria.DsRecorrerDescripcionMovimientos(hoy, 1))
        ' Monitoreo gets a connection with no connection string and leaves it open.
        Mostrar("Monitoreo del " & hoy, auditoria.Monitoreo(1, hoy, New SqlConnection))
    End Sub

    Sub Mostrar(titulo As String, tabla As DataTable)
        Console.WriteLine(titulo & ":")
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine("  " & String.Join(" | ", fila.ItemArray))
        Next
    End Sub
End Module
