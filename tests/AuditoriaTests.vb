' Every job of Auditoria against the SQL Server stand-in, loaded with src/Auditoria.sql and example/Datos.sql.
Public Class AuditoriaTests
    ''' <summary>
    ''' Shared by every test and compared with the day columns the queries return, so each test
    ''' assumes it runs on the day Hoy was taken.
    ''' </summary>
    Private Shared ReadOnly Hoy As String = Date.Now.ToString("dd/MM/yyyy")
    ''' <summary>
    ''' xUnit makes a new AuditoriaTests for each test, but all tests share one server and database,
    ''' so rows from earlier tests stay and the assertions filter by name, company or day.
    ''' </summary>
    Private ReadOnly auditoria As New Auditoria(New FnFE.Funciones)

    Shared Sub New()
        BD.ABD.CadenaConexion = "Server=127.0.0.1," & Servidor.Iniciar(0, "Auditoria.sql", "Datos.sql") & ";User ID=sa;Password=x"
    End Sub

    ' As a caller does: on its own command, in a transaction that it commits.
    Private Shared Sub Registrar(registro As Action(Of SqlCommand))
        Using cn As New SqlConnection(BD.ABD.CadenaConexion)
            cn.Open()
            ' Auditoria writes through the caller's command and transaction; the commit after
            ' registro returns is what makes its rows visible to the later reads on other
            ' connections.
            Dim cmd As New SqlCommand With {.Connection = cn, .Transaction = cn.BeginTransaction()}
            registro(cmd)
            cmd.Transaction.Commit()
        End Using
    End Sub

    Private Shared Function Consultar(sql As String) As String
        Using cn As New SqlConnection(BD.ABD.CadenaConexion), cmd As New SqlCommand(sql, cn)
            cn.Open()
            Return CStr(cmd.ExecuteScalar())
        End Using
    End Function

    Private Shared Function Columna(tabla As DataTable, nombre As String) As String()
        ' CStr throws on a DBNull cell, so the named column must be filled in every row.
        Return tabla.Rows.Cast(Of DataRow).Select(Function(f) CStr(f(nombre))).ToArray()
    End Function

    <Fact>
    Public Sub InsertarTabla_GuardaUsuarioNivelYAbmDelDia()
        Registrar(Sub(cmd)
                      ' The three flags pick ABM: 1,0,0 gives Registro creado, 0,1,0 modificado
                      ' and 0,0,1 eliminado; the next number picks the user, 1 ANA, 2 BRUNO, 3
                      ' CARLA.
                      auditoria.InsertarTabla("ARTICULOS", "1", "Tornillo", 1, 0, 0, 1, 1, cmd)
                      auditoria.InsertarTabla("ARTICULOS", "2", "Tuerca", 0, 1, 0, 2, 1, cmd)
                      auditoria.InsertarTabla("ARTICULOS", "3", "Arandela", 0, 0, 1, 3, 1, cmd)
                      ' User number 9 expects an empty USUARIO yet NIVEL Operador, so the row is
                      ' still written and listed.
                      auditoria.InsertarTabla("ARTICULOS", "4", "Clavo", 1, 0, 0, 9, 1, cmd)
                  End Sub)
        ' Sorted by CODIGO because row order is not otherwise fixed; the ARCHIVO filter ignores
        ' rows from other tests.
        Dim filas = auditoria.DsRecorrerDescripcionTablas(Hoy, 1).Select("ARCHIVO = 'ARTICULOS'", "CODIGO")
        Assert.Equal({"1|Tornillo|ANA|Administrador|Registro creado|Comercial Norte|" & Hoy,
                      "2|Tuerca|BRUNO|Supervisor|Registro modificado|Comercial Norte|" & Hoy,
                      "3|Arandela|CARLA|Operador|Registro eliminado|Comercial Norte|" & Hoy,
                      "4|Clavo||Operador|Registro creado|Comercial Norte|" & Hoy},
                     filas.Select(Function(f) String.Join("|", f("CODIGO"), f("DESCRIPCION"), f("USUARIO"), f("NIVEL"), f("ABM"), f("EMPRESA"), f("FECHAABM"))))
    End Sub

    <Fact>
    Public Sub InsertarMovimiento_GuardaElDocumentoDelDia()
        ' The amount text 120.5 and the free text 1 linea must come back unchanged.
        Registrar(Sub(cmd) auditoria.InsertarMovimiento("RECIBO", "2", "X", "0002-00000007", "DOLARES", "950", "960", Hoy, Hoy,
                                                         "", "120.5", "1 linea", 0, 1, 0, 2, 1, cmd))
        Dim f = auditoria.DsRecorrerDescripcionMovimientos(Hoy, 1).Select("MOVIMIENTO = 'RECIBO'").Single()
        Assert.Equal("Comercial Norte|2|X|0002-00000007|DOLARES|120.5|1 linea|BRUNO|Supervisor|Registro modificado",
                     String.Join("|", f("EMPRESA"), f("SUCURSAL"), f("COMPROBANTE"), f("NUMERO"), f("MONEDA"), f("IMPORTE"),
                                 f("LINEASDETALLE"), f("USUARIO"), f("NIVEL"), f("ABM")))
    End Sub

    <Fact>
    Public Sub Eliminar_BorraSoloEseCargo_YAvisaSiNoPuede()
        Registrar(Sub(cmd) auditoria.Eliminar(2, cmd))
        Using cerrada As New SqlConnection(BD.ABD.CadenaConexion)
            ' A command on a connection never opened must make Eliminar throw
            ' InvalidOperationException, as SqlClient does for a closed connection, and cargo 1
            ' must survive it.
            Assert.Throws(Of InvalidOperationException)(Sub() auditoria.Eliminar(1, New SqlCommand With {.Connection = cerrada}))
        End Using
        Assert.Equal("1", Consultar("SELECT COUNT(*) FROM CARGO WHERE CODCARGO = 1"))
        Assert.Equal("0", Consultar("SELECT COUNT(*) FROM CARGO WHERE CODCARGO = 2"))
    End Sub

    <Fact>
    Public Sub TablasYMovimientos_NombranCadaUnoUnaVez()
        Registrar(Sub(cmd)
                      ' PAISES is recorded twice, yet Tablas and Movimientos must list it once.
                      For Each nombre In {"PAISES", "PROVINCIAS", "PAISES"}
                          auditoria.InsertarTabla(nombre, "1", "", 1, 0, 0, 1, 1, cmd)
                          auditoria.InsertarMovimiento(nombre & "-MOV", "", "", "", "", "", "", Hoy, Hoy, "", "0", "", 1, 0, 0, 1, 1, cmd)
                      Next
                  End Sub)
        Dim tablas = Columna(auditoria.Tablas().Tables(0), "ARCHIVO")
        ' Movimientos names its column VALOR, not ARCHIVO as Tablas does.
        Dim movimientos = Columna(auditoria.Movimientos().Tables(0), "VALOR")
        Assert.Equal(1, tablas.Count(Function(n) n = "PAISES"))
        Assert.Equal(1, tablas.Count(Function(n) n = "PROVINCIAS"))
        Assert.Equal(1, movimientos.Count(Function(n) n = "PAISES-MOV"))
        Assert.Equal(1, movimientos.Count(Function(n) n = "PROVINCIAS-MOV"))
    End Sub

    <Fact>
    Public Sub EliminarHistorial_BorraLoDeLaEmpresaConLaCondicion_YNadaSiLaRechaza()
        Registrar(Sub(cmd)
                      For Each empresa In {1, 2}
                          auditoria.InsertarTabla("MONEDAS", "1", "", 1, 0, 0, 1, empresa, cmd)
                          auditoria.InsertarMovimiento("AJUSTE", "", "", "", "", "", "", Hoy, Hoy, "", "0", "", 1, 0, 0, 1, empresa, cmd)
                      Next
                      auditoria.InsertarTabla("BANCOS", "1", "", 1, 0, 0, 1, 2, cmd)
                      auditoria.InsertarMovimiento("CHEQUE", "", "", "", "", "", "", Hoy, Hoy, "", "0", "", 1, 0, 0, 1, 2, cmd)
                  End Sub)
        ' The condition is appended as SQL after the company filter, hence its leading AND; with
        ' MONEDAS rows for companies 1 and 2, deleting for 2 leaves 1, and BANCOS is untouched.
        Assert.True(auditoria.EliminarHistorialTablas(" AND TABLA = 'MONEDAS'", 2))
        Assert.True(auditoria.EliminarHistorialMovimientos(" AND MOVIMIENTO = 'AJUSTE'", 2))
        ' A condition naming an unknown column makes the delete fail, and the method returns False
        ' rather than throwing.
        Assert.False(auditoria.EliminarHistorialTablas(" AND NOEXISTE = 1", 2))
        Assert.False(auditoria.EliminarHistorialMovimientos(" AND NOEXISTE = 1", 2))
        Assert.Equal("1", Consultar("SELECT COUNT(*) FROM AUDITORIATABLAS WHERE TABLA = 'MONEDAS'"))
        Assert.Equal("1", Consultar("SELECT COUNT(*) FROM AUDITORIATABLAS WHERE TABLA = 'BANCOS'"))
        Assert.Equal("1", Consultar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTOS WHERE MOVIMIENTO = 'AJUSTE'"))
        Assert.Equal("1", Consultar("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTOS WHERE MOVIMIENTO = 'CHEQUE'"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_DaLosDiasDeLaEmpresa()
        Registrar(Sub(cmd)
                      auditoria.InsertarTabla("ZONAS", "1", "", 1, 0, 0, 1, 1, cmd)
                      auditoria.InsertarMovimiento("PEDIDO", "", "", "", "", "", "", Hoy, Hoy, "", "0", "", 1, 0, 0, 1, 1, cmd)
                      For Each tabla In {"AUDITORIATABLAS", "AUDITORIAMOVIMIENTOS"}
                          ' Raw rows for a fixed past day give each table a second distinct day;
                          ' only CODIGO, EMPRESA and FECHA are set.
                          cmd.CommandText = "INSERT INTO " & tabla & " (CODIGO, EMPRESA, FECHA) VALUES (1000, 1, '2026-01-10 10:00:00')"
                          cmd.ExecuteNonQuery()
                      Next
                  End Sub)
        ' Days come in no fixed order, so OrderBy on d <> Hoy puts today first, as False sorts
        ' before True; the year-month-day text stored above is expected back day first.
        Assert.Equal({Hoy, "10/01/2026"}, Columna(auditoria.DsRecorrerCodigoTablas(1), "FECHA").OrderBy(Function(d) d <> Hoy))
        Assert.Equal({Hoy, "10/01/2026"}, Columna(auditoria.DsRecorrerCodigoMovimientos(1), "FECHA").OrderBy(Function(d) d <> Hoy))
        Assert.Empty(auditoria.DsRecorrerCodigoTablas(3).Rows)
        Assert.Empty(auditoria.DsRecorrerCodigoMovimientos(3).Rows)
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_FiltraEmpresaYDia()
        Registrar(Sub(cmd)
                      auditoria.InsertarTabla("MARCAS", "1", "", 1, 0, 0, 1, 2, cmd)
                      auditoria.InsertarMovimiento("DEVOLUCION", "", "", "", "", "", "", Hoy, Hoy, "", "0", "", 1, 0, 0, 1, 2, cmd)
                  End Sub)
        Assert.Equal({"Distribuidora Sur"}, Columna(auditoria.DsRecorrerDescripcionTablas(Hoy, 2), "EMPRESA").Distinct())
        Assert.Equal({"Distribuidora Sur"}, Columna(auditoria.DsRecorrerDescripcionMovimientos(Hoy, 2), "EMPRESA").Distinct())
        Assert.Empty(auditoria.DsRecorrerDescripcionTablas("01/01/2000", 1).Rows)
        Assert.Empty(auditoria.DsRecorrerDescripcionMovimientos("01/01/2000", 1).Rows)
    End Sub

    <Fact>
    Public Sub Monitoreo_UneTablasYMovimientosDelDiaEnLaConexionDelLlamador()
        Registrar(Sub(cmd)
                      auditoria.InsertarTabla("CIUDADES", "1", "", 1, 0, 0, 1, 1, cmd)
                      auditoria.InsertarMovimiento("REMITO", "", "", "", "", "", "", Hoy, Hoy, "", "0", "", 0, 0, 1, 3, 1, cmd)
                  End Sub)
        ' Given a connection with no connection string, Monitoreo must leave it open, and the
        ' second call then reuses it already open.
        Using cn As New SqlConnection
            Dim filas = auditoria.Monitoreo(1, Hoy, cn).Rows.Cast(Of DataRow).Select(Function(f) String.Join("|", f("MOVIMIENTO"), f("USUARIO"), f("ABM")))
            Assert.Equal(ConnectionState.Open, cn.State)
            Assert.Contains("CIUDADES|ANA|Registro creado", filas)
            Assert.Contains("REMITO|CARLA|Registro eliminado", filas)
            Assert.Empty(auditoria.Monitoreo(1, "01/01/2000", cn).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub DsSistemas_DaLosDeLaEmpresa()
        ' Fixed rows from Datos.sql, with their order asserted as well.
        Assert.Equal({"Compras", "Ventas"}, Columna(auditoria.DsSistemas(1), "DESCRIPCION"))
    End Sub

    <Fact>
    Public Sub DsModulos_DaLosDelSistema()
        Assert.Equal({"Clientes", "Facturas"}, Columna(auditoria.DsModulos(1, 1), "DESCRIPCION"))
    End Sub

    <Fact>
    Public Sub DsRecorrerModuloUsuario_DaLosPermisosComoSiNo()
        ' Each row is the module code, nine permissions shown as Si or No, then the module name,
        ' in the order the query returns.
        Assert.Equal({"2|Si|No|No|No|No|No|No|No|No|Clientes", "1|Si|Si|Si|No|Si|No|Si|No|No|Facturas"},
                     auditoria.DsRecorrerModuloUsuario(2, 1, 1).Rows.Cast(Of DataRow).Select(Function(f) String.Join("|", f.ItemArray)))
    End Sub
End Class
