' Stand-in for Microsoft SQL Server, for the tests and the example only: no part of the library.
' It speaks the little TDS that System.Data.SqlClient uses in this project (no encryption, any login)
' and hands the SQL to one SQLite database, rewriting only the T-SQL that SQLite lacks.
Public Module Servidor
    Private ReadOnly Colacion As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(args As String())
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & Iniciar(CInt(args(0)), args.Skip(1).ToArray()))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Runs the .sql files on a new database, then listens on 127.0.0.1 at the port (0: a free one), which it returns.
    Public Function Iniciar(puerto As Integer, ParamArray archivos() As String) As Integer
        Dim cadena = "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Using db As New SqliteConnection(cadena), c As New SqliteCommand("PRAGMA journal_mode=WAL;" &
                String.Concat(archivos.Select(Function(a) Traducir(File.ReadAllText(a)))), db)
            db.Open()
            c.ExecuteNonQuery()
        End Using
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Task.Factory.StartNew(Sub()
                                  Do
                                      Dim cliente = escucha.AcceptTcpClient()
                                      Task.Factory.StartNew(Sub() Atender(cliente, cadena), TaskCreationOptions.LongRunning)
                                  Loop
                              End Sub, TaskCreationOptions.LongRunning)
        Return CType(escucha.LocalEndpoint, IPEndPoint).Port
    End Function

    ' One TDS connection, with its own SQLite connection and transaction, until the client leaves.
    Private Sub Atender(cliente As TcpClient, cadena As String)
        Using red = cliente.GetStream(), db As New SqliteConnection(cadena)
            db.Open()
            Dim tx As SqliteTransaction = Nothing
            Do
                Dim tipo As Byte, mensaje = Recibir(red, tipo)
                Dim r As New BinaryReader(New MemoryStream(mensaje)), salida As New MemoryStream, w As New BinaryWriter(salida)
                ' The ALL_HEADERS block, transaction descriptor included, is skipped, so a request
                ' always runs in this connection's own SQLite transaction, where SQL Server binds
                ' it to the descriptor sent.
                If tipo <> &H12 AndAlso tipo <> &H10 Then r.BaseStream.Position = r.ReadInt32() ' ALL_HEADERS
                Select Case tipo
                    Case &H12 ' PRELOGIN: version 15.0, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7 of any user
                        Env(w, 1, "master", "master")
                        Env(w, 7, Colacion, New Byte() {})
                        Token(w, &HAD, Sub(b)
                                           b.Write(New Byte() {1, &H74, 0, 0, 4}) ' T-SQL, TDS 7.4
                                           BV(b, "SqlServer stand-in")
                                           b.Write(New Byte() {15, 0, 0, 0})
                                       End Sub)
                        ' The packet size is fixed at 4096 whatever the client asked for, matching
                        ' the 4088-byte chunks Enviar sends plus their 8-byte header.
                        Env(w, 4, "4096", "4096")
                        Done(w, &HFD, 0)
                    Case &HE ' transaction manager: 5 begin, 7 commit, 8 rollback
                        ' The descriptor is always 1, where SQL Server gives each transaction its
                        ' own.
                        Dim pedido = r.ReadUInt16(), id = BitConverter.GetBytes(1L)
                        If pedido = 5 Then
                            tx = db.BeginTransaction()
                            Env(w, 8, id, New Byte() {})
                        Else
                            ' Any request other than 5 and 7 is taken as a rollback, while SQL
                            ' Server also handles others, such as save points.
                            If pedido = 7 Then tx.Commit() Else tx.Rollback()
                            tx = Nothing
                            Env(w, pedido + 2, New Byte() {}, id)
                        End If
                        Done(w, &HFD, 0)
                    Case 1 ' SQL batch
                        Ejecutar(w, db, tx, Encoding.Unicode.GetString(r.ReadBytes(mensaje.Length)), New List(Of SqliteParameter), &HFD)
                    Case 3 ' RPC sp_executesql: the statement, its declarations, then the parameters
                        r.ReadBytes(6)
                        Dim sql As String = Nothing, parametros As New List(Of SqliteParameter)
                        Do While r.BaseStream.Position < mensaje.Length
                            Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)), valor As Object = DBNull.Value
                            r.ReadByte() ' status
                            ' Only int and nvarchar parameters are read; every other type is
                            ' parsed as nvarchar, unlike SQL Server, which takes every TDS type.
                            If r.ReadByte() = &H26 Then ' INTN
                                r.ReadByte()
                                Select Case r.ReadByte()
                                    Case 1 : valor = r.ReadByte()
                                    Case 2 : valor = r.ReadInt16()
                                    Case 4 : valor = r.ReadInt32()
                                    Case 8 : valor = r.ReadInt64()
                                End Select
                            Else ' NVARCHAR
                                r.ReadBytes(7)
                                Dim largo = r.ReadUInt16()
                                If largo <> &HFFFF Then valor = Encoding.Unicode.GetString(r.ReadBytes(largo))
                            End If
                            If sql Is Nothing Then sql = valor Else If nombre <> "" Then parametros.Add(New SqliteParameter(nombre, valor))
                        Loop
                        Ejecutar(w, db, tx, sql, parametros, &HFE)
                End Select
                Enviar(red, salida.ToArray())
            Loop
        End Using
    End Sub

    ' Results as COLMETADATA, ROWs of nvarchar text and DONE with the count; a failure as ERROR and DONE.
    Private Sub Ejecutar(w As BinaryWriter, db As SqliteConnection, tx As SqliteTransaction, sql As String, parametros As List(Of SqliteParameter), fin As Byte)
        Try
            Using c As New SqliteCommand(Traducir(sql), db, tx)
                c.Parameters.AddRange(parametros)
                Using rd = c.ExecuteReader()
                    Dim filas = 0
                    If rd.FieldCount > 0 Then
                        w.Write(CByte(&H81))
                        w.Write(CUShort(rd.FieldCount))
                        For i = 0 To rd.FieldCount - 1
                            w.Write(0) : w.Write(1US) : w.Write(CByte(&HE7)) : w.Write(8000US) : w.Write(Colacion)
                            BV(w, rd.GetName(i))
                        Next
                    End If
                    Do While rd.Read()
                        filas += 1
                        w.Write(CByte(&HD1))
                        For i = 0 To rd.FieldCount - 1
                            Dim v = Encoding.Unicode.GetBytes(Convert.ToString(rd.GetValue(i), CultureInfo.InvariantCulture))
                            If rd.IsDBNull(i) Then w.Write(&HFFFFUS) Else w.Write(CUShort(v.Length)) : w.Write(v)
                        Next
                    Loop
                    Done(w, fin, &H10, Math.Max(filas, rd.RecordsAffected))
                End Using
            End Using
        Catch ex As Exception
            Token(w, &HAA, Sub(b)
                               ' Every failure is error 50000, state 1, class 16, with SQLite's
                               ' message, where SQL Server sends each error's own number.
                               b.Write(50000) : b.Write(CByte(1)) : b.Write(CByte(16))
                               b.Write(CUShort(ex.Message.Length)) : b.Write(Encoding.Unicode.GetBytes(ex.Message))
                               BV(b, "") : BV(b, "") : b.Write(1)
                           End Sub)
            Done(w, fin, 2)
        End Try
    End Sub

    ' What this project's T-SQL uses and SQLite lacks.
    Private Function Traducir(sql As String) As String
        ' The lock hint is dropped, so reads take no update lock, unlike SQL Server.
        sql = sql.Replace(" WITH (UPDLOCK, HOLDLOCK)", "")
        sql = Regex.Replace(sql, "CONVERT\(VARCHAR\(\d+\), *([\w.]+), *(103|108)\)",
                            Function(c) "strftime('" & If(c.Groups(2).Value = "103", "%d/%m/%Y", "%H:%M:%S") & "', " & c.Groups(1).Value & ")")
        sql = Regex.Replace(sql, "CAST\((@\w+) \+ ' *([\d:]+) *' AS DATETIME\)", "(substr($1, 7, 4) || '-' || substr($1, 4, 2) || '-' || substr($1, 1, 2) || ' $2')")
        Return sql.Replace("ISNULL(", "IFNULL(").Replace("GETDATE()", "(datetime('now', 'localtime'))")
    End Function

    Private Function Recibir(red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream, cabecera(7) As Byte
        Do
            red.ReadExactly(cabecera)
            tipo = cabecera(0)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            red.ReadExactly(cuerpo)
            mensaje.Write(cuerpo)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Sub Enviar(red As Stream, datos As Byte())
        Dim i = 0
        Do
            Dim n = Math.Min(4088, datos.Length - i), ultimo = (i + n = datos.Length)
            red.Write(New Byte() {4, If(ultimo, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0})
            red.Write(datos, i, n)
            i += n
        Loop Until i = datos.Length
    End Sub

    Private Sub Token(w As BinaryWriter, tipo As Byte, cuerpo As Action(Of BinaryWriter))
        Dim b As New MemoryStream
        cuerpo(New BinaryWriter(b))
        w.Write(tipo) : w.Write(CUShort(b.Length)) : w.Write(b.ToArray())
    End Sub

    ' ENVCHANGE; text values go as B_VARCHAR, bytes as B_VARBYTE.
    Private Sub Env(w As BinaryWriter, tipo As Byte, nuevo As Object, viejo As Object)
        Token(w, &HE3, Sub(b)
                           b.Write(tipo)
                           For Each v In {nuevo, viejo}
                               If TypeOf v Is String Then BV(b, v) Else b.Write(CByte(v.Length)) : b.Write(v)
                           Next
                       End Sub)
    End Sub

    Private Sub BV(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub Done(w As BinaryWriter, token As Byte, estado As UShort, Optional filas As Long = 0)
        w.Write(token) : w.Write(estado) : w.Write(0US) : w.Write(filas)
    End Sub
End Module
