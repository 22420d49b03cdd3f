Imports System.Data.SqlClient


''' <summary>
''' Every read and history-delete method below shares this one command object and the fields sqlc,
''' da and sql, so calls on one instance must not overlap.
''' </summary>
Public Class Auditoria
    ''' <summary>
    ''' Only the constructor that takes funcion sets this field. InsertarTabla and
    ''' InsertarMovimiento call it to look up the user, so they need an instance built with that
    ''' constructor.
    ''' </summary>
    Private funcion As FnFE.IDataSource
    Private ser As New BD.ABD
    ''' <summary>
    ''' Own connection used by the read and delete methods; each passes it to ser.Abrir before the
    ''' query and to ser.Cerrar in its Finally block.
    ''' </summary>
    Private sqlc As SqlClient.SqlConnection
    Private cmd As SqlClient.SqlCommand
    ''' <summary>
    ''' Set by the two history-delete methods. A new transaction is started on sqlc for each call,
    ''' and the field keeps the last one.
    ''' </summary>
    Private myTrans As SqlClient.SqlTransaction
    ''' <summary>
    ''' Holds the text of the last statement built; every method overwrites it before use.
    ''' </summary>
    Private sql As String
    Private dtCodigo As DataTable
    Private dtDetalle As DataTable
    ''' <summary>
    ''' DsRecorrer* methods create dtCodigo and dtDetalle anew per call, but this table and the
    ''' three below are created once and reused: their rows are cleared on each call and the same
    ''' instance is returned, so a caller holding an earlier result sees it replaced.
    ''' </summary>
    Private dtMonitoreo As New DataTable("MONITOREO")
    Private da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Both usuario and nivel are overwritten by every InsertarTabla/InsertarMovimiento call before
    ''' they are bound as parameters.
    ''' </summary>
    Private usuario As String
    Private nivel As String
    Private dtSistema As New DataTable("SISTEMA")
    Private dtModulo As New DataTable("MODULO")
    Private dtModuloUsuario As New DataTable("MODULOUSUARIO")


    ''' <summary>
    ''' Builds the instance used for audit inserts, since funcion is needed to resolve the user's
    ''' name and level.
    ''' </summary>
    Public Sub New(ByVal funcion As FnFE.IDataSource)
        Me.funcion = funcion
        Me.cmd = New SqlCommand
        Me.sqlc = New SqlConnection
    End Sub
    ''' <summary>
    ''' Leaves funcion unset; only the read and delete methods that do not call funcion are usable
    ''' from an instance built this way.
    ''' </summary>
    Sub New()
        Me.cmd = New SqlCommand
        Me.sqlc = New SqlConnection
    End Sub
    ''' <summary>
    ''' Replaces a Nothing value with an empty string, so the column receives '' rather than a
    ''' missing parameter. The parameter is returned so the caller can later remove exactly what it
    ''' added.
    ''' </summary>
    Private Function AgregarParametro(ByVal comando As SqlCommand, ByVal nombre As String, ByVal valor As String) As SqlParameter
        Return comando.Parameters.AddWithValue(nombre, If(valor, ""))
    End Function
    ''' <summary>
    ''' The cmd argument shadows the cmd field, so the insert runs on the caller's command,
    ''' connection and any transaction the caller set; this method never opens or closes anything.
    ''' </summary>
    Public Sub InsertarTabla(tabla As String, codigo As String, descripcion As String, insertar As Byte, modificar As Byte, eliminar As Byte, codUsuario As Long, codEmpresa As Long, cmd As SqlCommand)

        ' The value funcion returns for the DESUSUARIO column of the USUARIO row keyed by
        ' codUsuario is what gets written as the audit user.
        Me.usuario = funcion.Descripcion_Tabla("DESUSUARIO", "USUARIO", "CODUSUARIO", CStr(codUsuario), codEmpresa)
        Dim nivelusu As String = funcion.Descripcion_Tabla("NIVELCUENTA", "USUARIO", "CODUSUARIO", CStr(codUsuario), codEmpresa)

        ' The returned NIVELCUENTA text maps "1" to Administrador and "2" to Supervisor; anything
        ' else, including an empty or Nothing result, falls through to Operador.
        If nivelusu = "1" Then
            nivel = "Administrador"
        Else
            If nivelusu = "2" Then
                Me.nivel = "Supervisor"
            Else
                nivel = "Operador"
            End If
        End If

        sql = ""

        ' CODIGO is computed inside the INSERT as MAX+1: an empty table yields 0+1 = 1, and a
        ' table whose highest CODIGO is 41 yields 42. UPDLOCK with HOLDLOCK keeps the read range
        ' locked until the caller's transaction ends, so a concurrent insert waits instead of
        ' reading the same maximum. The numeric arguments codEmpresa, insertar, modificar and
        ' eliminar are concatenated as literals; for example, insertar=1, modificar=0, eliminar=0
        ' ends the statement with "1, 0, 0)".
        sql = "INSERT INTO AUDITORIATABLAS(" & _
            "CODIGO, " & _
            "EMPRESA, " & _
            "TABLA, " & _
            "NUMCODIGO, " & _
            "DESCRIPCION, " & _
            "USUARIO, " & _
            "NIVEL, " & _
            "INSERTAR, " & _
            "MODIFICAR, " & _
            "ELIMINAR) " & _
         "VALUES(" & _
            "(SELECT ISNULL(MAX(CODIGO), 0) + 1 FROM AUDITORIATABLAS WITH (UPDLOCK, HOLDLOCK)), " & _
            codEmpresa & ", " & _
            "@TABLA, " & _
            "@NUMCODIGO, " & _
            "@DESCRIPCION, " & _
            "@USUARIO, " & _
            "@NIVEL, " & _
                insertar & ", " & _
                modificar & ", " & _
                eliminar & ")"
        cmd.CommandText = sql
        Dim parametros As New List(Of SqlParameter)
        parametros.Add(AgregarParametro(cmd, "@TABLA", tabla))
        parametros.Add(AgregarParametro(cmd, "@NUMCODIGO", codigo))
        parametros.Add(AgregarParametro(cmd, "@DESCRIPCION", descripcion))
        parametros.Add(AgregarParametro(cmd, "@USUARIO", usuario))
        parametros.Add(AgregarParametro(cmd, "@NIVEL", nivel))
        ' The Finally block removes only the parameters added here, even when the insert throws.
        ' This lets the caller reuse the same command for another statement; leaving @TABLA behind
        ' would make a second call add a duplicate parameter name.
        Try
            cmd.ExecuteNonQuery()
        Finally
            For Each parametro As SqlParameter In parametros
                cmd.Parameters.Remove(parametro)
            Next
        End Try

    End Sub
    ''' <summary>
    ''' Runs the same as InsertarTabla but for AUDITORIAMOVIMIENTOS. All descriptive values,
    ''' including dates, amounts and rates, arrive as strings and are bound as string parameters, so
    ''' the server converts them to the column types.
    ''' </summary>
    Public Sub InsertarMovimiento(movimiento As String, sucursal As String, comprobante As String, numero As String, moneda As String, cotizacion1 As String, cotizacion2 As String, fechaMovimiento As String, _
                                  fechaProceso As String, observacion As String, importe As String, detalle As String, insertar As Byte, modificar As Byte, eliminar As Byte, codUsuario As Long, codEmpresa As Long, cmd As SqlCommand)

        Me.usuario = funcion.Descripcion_Tabla("DESUSUARIO", "USUARIO", "CODUSUARIO", CStr(codUsuario), codEmpresa)
        Dim nivelusu As String = funcion.Descripcion_Tabla("NIVELCUENTA", "USUARIO", "CODUSUARIO", CStr(codUsuario), codEmpresa)

        If nivelusu = "1" Then
            nivel = "Administrador"
        Else
            If nivelusu = "2" Then
                Me.nivel = "Supervisor"
            Else
                nivel = "Operador"
            End If
        End If

        sql = ""
        ' Same MAX+1 numbering under UPDLOCK, HOLDLOCK as the table audit, computed separately
        ' over AUDITORIAMOVIMIENTOS, so the two audit tables each have their own CODIGO sequence.
        sql = "INSERT INTO AUDITORIAMOVIMIENTOS(" & _
            "CODIGO, " & _
            "EMPRESA, " & _
            "MOVIMIENTO, " & _
            "SUCURSAL, " & _
            "COMPROBANTE, " & _
            "NUMERO, " & _
            "MONEDA, " & _
            "COTIZACION1, " & _
            "COTIZACION2, " & _
            "FECHAMOVIMIENTO, " & _
            "FECHAPROCESO, " & _
            "OBSERVACION, " & _
            "IMPORTE, " & _
            "DETALLE, " & _
            "USUARIO, " & _
            "NIVEL, " & _
            "INSERTAR, " & _
            "MODIFICAR, " & _
            "ELIMINAR) " & _
         "VALUES(" & _
            "(SELECT ISNULL(MAX(CODIGO), 0) + 1 FROM AUDITORIAMOVIMIENTOS WITH (UPDLOCK, HOLDLOCK)), " & _
            codEmpresa & ", " & _
            "@MOVIMIENTO, " & _
            "@SUCURSAL, " & _
            "@COMPROBANTE, " & _
            "@NUMERO, " & _
            "@MONEDA, " & _
            "@COTIZACION1, " & _
            "@COTIZACION2, " & _
            "@FECHAMOVIMIENTO, " & _
            "@FECHAPROCESO, " & _
            "@OBSERVACION, " & _
            "@IMPORTE, " & _
            "@DETALLE, " & _
            "@USUARIO, " & _
            "@NIVEL, " & _
            insertar & ", " & _
                modificar & ", " & _
                eliminar & ")"
        cmd.CommandText = sql
        Dim parametros As New List(Of SqlParameter)
        parametros.Add(AgregarParametro(cmd, "@MOVIMIENTO", movimiento))
        parametros.Add(AgregarParametro(cmd, "@SUCURSAL", sucursal))
        parametros.Add(AgregarParametro(cmd, "@COMPROBANTE", comprobante))
        parametros.Add(AgregarParametro(cmd, "@NUMERO", numero))
        parametros.Add(AgregarParametro(cmd, "@MONEDA", moneda))
        parametros.Add(AgregarParametro(cmd, "@COTIZACION1", cotizacion1))
        parametros.Add(AgregarParametro(cmd, "@COTIZACION2", cotizacion2))
        parametros.Add(AgregarParametro(cmd, "@FECHAMOVIMIENTO", fechaMovimiento))
        parametros.Add(AgregarParametro(cmd, "@FECHAPROCESO", fechaProceso))
        parametros.Add(AgregarParametro(cmd, "@OBSERVACION", observacion))
        parametros.Add(AgregarParametro(cmd, "@IMPORTE", importe))
        parametros.Add(AgregarParametro(cmd, "@DETALLE", detalle))
        parametros.Add(AgregarParametro(cmd, "@USUARIO", usuario))
        parametros.Add(AgregarParametro(cmd, "@NIVEL", nivel))
        ' Same cleanup rule as InsertarTabla: the fourteen added parameters are removed whether or
        ' not the insert succeeds.
        Try
            cmd.ExecuteNonQuery()
        Finally
            For Each parametro As SqlParameter In parametros
                cmd.Parameters.Remove(parametro)
            Next
        End Try

    End Sub
    ''' <summary>
    ''' Runs on the caller's command and connection. The statement is a single DELETE on CARGO keyed
    ''' by CODCARGO, and the return value of ExecuteNonQuery is not checked, so zero matching rows
    ''' is not reported.
    ''' </summary>
    Public Sub Eliminar(ByVal codigo As Long, ByVal cmd As SqlCommand)
        sql = ""
        sql = "DELETE FROM CARGO WHERE CODCARGO = " & codigo & " "
        cmd.CommandText = sql
        cmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Returns the distinct TABLA values with the same text in both ARCHIVO and VALOR. Any
    ''' exception is swallowed, so on failure the caller gets an empty DataSet rather than an error.
    ''' </summary>
    Public Function Tablas() As DataSet
        Dim ds As New DataSet
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT DISTINCT TABLA AS ARCHIVO, TABLA AS VALOR FROM AUDITORIATABLAS"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(ds)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Same shape as Tablas, over the MOVIMIENTO column of AUDITORIAMOVIMIENTOS.
    ''' </summary>
    Public Function Movimientos() As DataSet
        Dim ds As New DataSet
        ser.Abrir(sqlc)
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT DISTINCT MOVIMIENTO AS ARCHIVO, MOVIMIENTO AS VALOR FROM AUDITORIAMOVIMIENTOS"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(ds)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' condicion is appended verbatim after "WHERE EMPRESA = n ", so it must be empty or begin with
    ''' AND/OR. For example, codEmpresa 3 and an empty condicion deletes every table-audit row of
    ''' company 3.
    ''' </summary>
    Public Function EliminarHistorialTablas(ByVal condicion As String, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        ' A named transaction is started on sqlc, and the Rollback below uses the same name.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarHistoTablas")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM AUDITORIATABLAS " & _
                            " WHERE EMPRESA = " & codEmpresa & " " & condicion & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            ' True means the DELETE ran and committed; it says nothing about how many rows were
            ' removed, and zero rows still returns True.
            Return True
        Catch ex As Exception
            ' If the rollback itself fails, both branches still return False, so the caller only
            ' sees success or failure. The Finally block passes sqlc to ser.Cerrar on every path.
            Try
                myTrans.Rollback("EliminarHistoTablas")
            Catch ex1 As Exception
                If myTrans.Connection Is Nothing = False Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Mirror of EliminarHistorialTablas for AUDITORIAMOVIMIENTOS, with the same rules for
    ''' condicion and the same True/False meaning.
    ''' </summary>
    Public Function EliminarHistorialMovimientos(ByVal condicion As String, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarHistoMovimientos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM AUDITORIAMOVIMIENTOS " & _
                            " WHERE EMPRESA = " & codEmpresa & " " & condicion & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarHistoMovimientos")
            Catch ex1 As Exception
                If myTrans.Connection Is Nothing = False Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Style 103 formats each timestamp as dd/mm/yyyy, which fills VARCHAR(10) exactly, and
    ''' DISTINCT collapses the rows to one per calendar day. There is no ORDER BY, so day order is
    ''' whatever the server returns. Errors are swallowed and yield an empty table.
    ''' </summary>
    Public Function DsRecorrerCodigoTablas(ByVal codEmpresa As Long) As DataTable

        dtCodigo = New DataTable("CODIGO")
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT DISTINCT CONVERT(VARCHAR(10),FECHA,103) AS FECHA FROM AUDITORIATABLAS WHERE EMPRESA = " & codEmpresa & " "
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
    ''' <summary>
    ''' fecha is meant to be a day string such as one returned by DsRecorrerCodigoTablas. It is
    ''' concatenated with a time and CAST to DATETIME, so how the server reads it depends on the
    ''' session's date settings. The range runs from midnight to 23:59:59 inclusive.
    ''' </summary>
    Public Function DsRecorrerDescripcionTablas(ByVal fecha As String, ByVal codEmpresa As Long) As DataTable

        dtDetalle = New DataTable("AUDITORIA")
        ser.Abrir(sqlc)
        sql = ""
        ' The CASE takes the first flag equal to 1 in the order INSERTAR, MODIFICAR, ELIMINAR; for
        ' example, 0/1/1 gives 'Registro modificado', and all zeros give NULL. HORAABM uses style
        ' 108 (hh:mi:ss, 24-hour, fixed width), so sorting that text is chronological within the
        ' day.
        sql = " SELECT A.CODIGO AS NUMEROABM, E.NOMFANTASIA AS EMPRESA, CONVERT(VARCHAR(10), A.FECHA, 108) AS HORAABM, A.TABLA AS ARCHIVO,  " & _
              " A.NUMCODIGO AS CODIGO, A.DESCRIPCION AS DESCRIPCION, " & _
              " A.USUARIO AS USUARIO, A.NIVEL AS NIVEL, " & _
              " CASE " & _
              " WHEN A.INSERTAR = 1 THEN 'Registro creado' " & _
              " WHEN A.MODIFICAR = 1 THEN 'Registro modificado' " & _
              " WHEN A.ELIMINAR = 1 THEN 'Registro eliminado' " & _
              " END AS ABM, " & _
              " CONVERT(VARCHAR(10), A.FECHA, 103) AS FECHAABM " & _
              " FROM AUDITORIATABLAS A INNER JOIN EMPRESA E ON A.EMPRESA = E.CODEMPRESA " & _
              " WHERE CODEMPRESA = " & codEmpresa & " " & _
              " AND FECHA >= CAST(@FECHA + ' 00:00:00 ' AS DATETIME) AND FECHA <= CAST(@FECHA + ' 23:59:59 ' AS DATETIME) " & _
              " ORDER BY HORAABM, ARCHIVO "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Clear drops any parameters left on the shared command by earlier calls, so @FECHA is
            ' the only parameter bound.
            cmd.Parameters.Clear()
            AgregarParametro(cmd, "@FECHA", fecha)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle

    End Function
    ''' <summary>
    ''' Same per-day listing as DsRecorrerCodigoTablas, built from AUDITORIAMOVIMIENTOS.
    ''' </summary>
    Public Function DsRecorrerCodigoMovimientos(ByVal codEmpresa As Long) As DataTable

        dtCodigo = New DataTable("CODIGO")
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT DISTINCT CONVERT(VARCHAR(10),FECHA,103) AS FECHA FROM AUDITORIAMOVIMIENTOS WHERE EMPRESA = " & codEmpresa & " "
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
    ''' <summary>
    ''' Same day filter and CASE rules as DsRecorrerDescripcionTablas. Rows are ordered by the
    ''' hh:mi:ss text and then by movement.
    ''' </summary>
    Public Function DsRecorrerDescripcionMovimientos(ByVal fecha As String, ByVal codEmpresa As Long) As DataTable

        dtDetalle = New DataTable("AUDITORIA")
        ser.Abrir(sqlc)
        sql = ""
        sql = " SELECT A.CODIGO AS NUMEROABM, E.NOMFANTASIA AS EMPRESA, A.MOVIMIENTO AS MOVIMIENTO, " & _
              " A.SUCURSAL AS SUCURSAL, A.COMPROBANTE AS COMPROBANTE, " & _
                        " A.IMPORTE, " & _
              " A.NUMERO AS NUMERO, A.MONEDA AS MONEDA, A.COTIZACION1, A.COTIZACION2, " & _
              " A.FECHAMOVIMIENTO, A.FECHAPROCESO,A.DETALLE AS LINEASDETALLE, " & _
              " A.USUARIO, A.NIVEL, " & _
              " CASE " & _
              " WHEN A.INSERTAR = 1 THEN 'Registro creado' " & _
              " WHEN A.MODIFICAR = 1 THEN 'Registro modificado' " & _
              " WHEN A.ELIMINAR = 1 THEN 'Registro eliminado' " & _
              " END AS ABM, " & _
              " CONVERT(VARCHAR(10), A.FECHA, 103) AS FECHAABM, " & _
              " CONVERT(VARCHAR(10), A.FECHA, 108) AS HORAABM " & _
              " FROM AUDITORIAMOVIMIENTOS A INNER JOIN EMPRESA E ON A.EMPRESA = E.CODEMPRESA " & _
              " WHERE CODEMPRESA =   " & _
              codEmpresa & " " & _
              " AND FECHA >= CAST(@FECHA + ' 00:00:00 ' AS DATETIME) AND FECHA <= CAST(@FECHA + ' 23:59:59 ' AS DATETIME) " & _
              " ORDER BY HORAABM, A.MOVIMIENTO  "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro(cmd, "@FECHA", fecha)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function
    ''' <summary>
    ''' Works on the caller's connection: it is opened only when Closed and is never closed here, so
    ''' the caller keeps ownership. The results go into the reused dtMonitoreo table.
    ''' </summary>
    Public Function Monitoreo(ByVal codEmpresa As Long, ByVal fecha As String, ByRef cnn As SqlClient.SqlConnection) As DataTable
        dtMonitoreo.Rows.Clear()
        If cnn.State = ConnectionState.Closed Then
            ser.Abrir(cnn)
        End If
        sql = ""
        ' UNION ALL merges both audit tables for one company and day, aliasing TABLA as MOVIMIENTO
        ' so the columns line up. The final ORDER BY applies to the whole union, and FECHA keeps
        ' its full datetime, so the merged rows come out in time order.
        sql = " SELECT" & _
              " FECHA," & _
              " CONVERT(VARCHAR(10), A.FECHA, 108) AS HORAABM, A.MOVIMIENTO AS MOVIMIENTO, " & _
              " A.USUARIO, A.NIVEL, " & _
              " CASE " & _
              " WHEN A.INSERTAR = 1 THEN 'Registro creado' " & _
              " WHEN A.MODIFICAR = 1 THEN 'Registro modificado' " & _
              " WHEN A.ELIMINAR = 1 THEN 'Registro eliminado' " & _
              " END AS ABM " & _
              " FROM AUDITORIAMOVIMIENTOS A " & _
              " WHERE EMPRESA =   " & _
              codEmpresa & " " & _
              " AND FECHA >= CAST(@FECHA + ' 00:00:00 ' AS DATETIME) AND FECHA <= CAST(@FECHA + ' 23:59:59 ' AS DATETIME) " & _
              " UNION ALL " & _
              " SELECT" & _
              " FECHA," & _
              " CONVERT(VARCHAR(10), A.FECHA, 108) AS HORAABM, A.TABLA AS MOVIMIENTO, " & _
              " A.USUARIO, A.NIVEL, " & _
              " CASE " & _
              " WHEN A.INSERTAR = 1 THEN 'Registro creado' " & _
              " WHEN A.MODIFICAR = 1 THEN 'Registro modificado' " & _
              " WHEN A.ELIMINAR = 1 THEN 'Registro eliminado' " & _
              " END AS ABM " & _
              " FROM AUDITORIATABLAS A " & _
              " WHERE EMPRESA =   " & _
             codEmpresa & " " & _
              " AND FECHA >= CAST(@FECHA + ' 00:00:00 ' AS DATETIME) AND FECHA <= CAST(@FECHA + ' 23:59:59 ' AS DATETIME) " & _
              " ORDER BY FECHA, MOVIMIENTO  "

        ' There is no Finally block here and exceptions are swallowed, so on failure the returned
        ' table holds whatever Fill produced, possibly no rows.
        Try
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro(cmd, "@FECHA", fecha)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtMonitoreo)
        Catch ex As Exception
        End Try
        Return dtMonitoreo
    End Function
    ''' <summary>
    ''' Returns the systems of one company with trailing spaces trimmed, ordered by the trimmed
    ''' description. Errors leave the cleared table empty.
    ''' </summary>
    Public Function DsSistemas(ByVal empcodigo As Long) As DataTable
        dtSistema.Rows.Clear()
        ser.Abrir(sqlc)
        sql = " SELECT CODSISTEMAS AS CODIGO, RTRIM(NUMSISTEMAS)  AS NUMSISTEMA, " & _
              " RTRIM(DESSISTEMAS) AS DESCRIPCION FROM SISTEMAS " & _
              " WHERE CODEMPRESA = " & empcodigo & " " & _
              " ORDER BY DESCRIPCION"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtSistema)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtSistema
    End Function
    ''' <summary>
    ''' Lists the modules belonging to one system, keeping only those whose own CODEMPRESA matches,
    ''' ordered by description.
    ''' </summary>
    Public Function DsModulos(ByVal codSistema As Long, ByVal empcodigo As Long) As DataTable
        dtModulo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = " SELECT CODMODULO AS CODIGO, RTRIM(DESMODULO) AS DESCRIPCION " & _
              " FROM MODULOS M, SISTEMAS S WHERE M.CODSISTEMAS = S.CODSISTEMAS " & _
              " AND M.CODSISTEMAS = " & codSistema & _
              " AND M.CODEMPRESA = " & empcodigo & " " & _
              " ORDER BY DESCRIPCION "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtModulo)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtModulo
    End Function
    ''' <summary>
    ''' Each permission column is bracketed because SELECT, INSERT, UPDATE, DELETE, PRINT and DESC
    ''' are reserved words. Each CASE yields 'No' only for 0: any other value gives 'Si', and a NULL
    ''' also gives 'Si', because NULL = 0 is not true. The company filter is applied to
    ''' MODULOUSUARIO, and modules are joined through CODMODULO and restricted to CodSistema.
    ''' </summary>
    Public Function DsRecorrerModuloUsuario(ByVal CodUsuario As Long, ByVal CodSistema As Long, ByVal codEmpresa As Long) As DataTable
        dtModuloUsuario.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = " SELECT MU.CODMODULO AS CODMODULO, " & _
              " CASE " & _
              " WHEN  MU.[SELECT] = 0 THEN 'No' ELSE 'Si' END AS SELECTS, " & _
              " CASE WHEN MU.[INSERT] = 0 THEN 'No' ELSE 'Si' " & _
              " END AS INSERTS, " & _
              " CASE WHEN  MU.[UPDATE] = 0 THEN 'No' ELSE 'Si' END AS UPDATES, " & _
              " CASE WHEN MU.[DELETE] = 0 THEN 'No' ELSE 'Si' END " & _
              " AS DELETES, " & _
              " CASE WHEN MU.[PRINT] = 0 THEN 'No' ELSE 'Si' " & _
              " END AS PRINTS, " & _
              " CASE WHEN MU.[LIMITECREDITO] = 0 THEN 'No' ELSE 'Si'END AS LIMITECREDITO, " & _
              " CASE WHEN MU.[DESC] = 0 THEN 'No'ELSE 'Si' END AS DESCUENTOS, " & _
              " CASE WHEN MU.VENCIDAS = 0 THEN 'No' ELSE 'Si' END AS VENCIDAS, " & _
              " CASE WHEN  MU.ANULAR = 0 THEN 'No' ELSE 'Si' END AS ANULAR, " & _
              " M.DESMODULO AS DESMODULO  FROM MODULOS M, MODULOUSUARIO MU " & _
              " WHERE M.CODSISTEMAS = " & _
                      "       " & CodSistema & " " & _
              " AND  MU.CODMODULO = M.CODMODULO AND  MU.CODUSUARIO =   " & _
                CodUsuario & " AND  MU.CODEMPRESA =   " & codEmpresa & "  ORDER BY DESMODULO "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtModuloUsuario)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtModuloUsuario
    End Function
End Class
