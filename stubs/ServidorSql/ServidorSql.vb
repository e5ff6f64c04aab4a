' Stand-in for SQL Server, for the example and the tests only: a small TDS server on 127.0.0.1 that speaks
' the part of the protocol that System.Data.SqlClient uses for the library's jobs and runs each statement
' for real in SQLite. No login check, no TLS. Arguments: the port (default 1433), then .sql files to run
' at start.
Public Module ServidorSql
    ' One in-memory database shared by every connection; the connection kept here keeps it alive.
    Const Base As String = "Data Source=promociones;Mode=Memory;Cache=Shared"
    ReadOnly Colacion As Byte() = {9, 4, &HD0, 0, &H34}
    Dim guardian As SqliteConnection
    Dim descriptores As Long

    Sub Main(ByVal args As String())
        Dim puerto = Iniciar(If(args.Length > 0, CInt(args(0)), 1433), args.Skip(1).ToArray())
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & puerto)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Runs the scripts, listens on the port (0 for a free one) and returns that port.</summary>
    Public Function Iniciar(ByVal puerto As Integer, ByVal scripts As String()) As Integer
        guardian = Conectar()
        For Each archivo In scripts
            Ejecutar(guardian, File.ReadAllText(archivo))
        Next
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Task.Run(Sub()
                     Do
                         Dim cliente = oyente.AcceptTcpClient()
                         Task.Run(Sub() Atender(cliente))
                     Loop
                 End Sub)
        Return CType(oyente.LocalEndpoint, IPEndPoint).Port
    End Function

    Function Conectar() As SqliteConnection
        Dim con As New SqliteConnection(Base)
        con.Open()
        ' T-SQL's GETDATE() is not in SQLite.
        con.CreateFunction("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        Return con
    End Function

    Sub Ejecutar(ByVal con As SqliteConnection, ByVal sql As String)
        Using cmd As New SqliteCommand(sql, con)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Sub Atender(ByVal cliente As TcpClient)
        Dim red = cliente.GetStream()
        Dim enTransaccion = False, descriptor As Long
        Using con = Conectar()
            Try
                Do
                    Dim tipo, estado As Byte
                    Dim m = LeerMensaje(red, tipo, estado)
                    ' A pooled connection opened again says "reset connection": undo what was left open.
                    If (estado And 8) <> 0 AndAlso enTransaccion Then Ejecutar(con, "ROLLBACK") : enTransaccion = False
                    Dim w As New BinaryWriter(New MemoryStream())
                    ' Batches, RPCs and transaction requests start with ALL_HEADERS, whose length comes first.
                    Dim p = If(m.Length >= 4, BitConverter.ToInt32(m, 0), 0)
                    Select Case tipo
                        Case &H12 ' prelogin: version, and encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, &HF, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 ' login: collation, LOGINACK for TDS 7.4, DONE
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Colacion) : w.Write(CByte(0))
                            w.Write(CByte(&HAD)) : w.Write(CShort(32)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
                            Nombre(w, "ServidorSql") : w.Write(New Byte() {&HF, 0, 7, &HD0})
                            Hecho(w, 0, 0)
                        Case 1 ' SQL batch
                            Responder(con, Encoding.Unicode.GetString(m, p, m.Length - p), New List(Of SqliteParameter), w)
                        Case 3 ' RPC sp_executesql: statement, declarations, then NVARCHAR values
                            Dim valores As New List(Of SqliteParameter)
                            Dim i = p + 6
                            Do While i < m.Length
                                Dim nombre = Encoding.Unicode.GetString(m, i + 1, m(i) * 2)
                                i += 1 + m(i) * 2
                                Dim largo = BitConverter.ToUInt16(m, i + 9)
                                Dim valor As Object = DBNull.Value
                                If largo <> &HFFFF Then valor = Encoding.Unicode.GetString(m, i + 11, largo) Else largo = 0
                                valores.Add(New SqliteParameter(nombre, valor))
                                i += 11 + largo
                            Loop
                            Responder(con, valores(0).Value, valores.Skip(2), w)
                        Case &HE ' transaction manager: begin, commit, rollback
                            Select Case m(p)
                                Case 5
                                    Ejecutar(con, "BEGIN")
                                    enTransaccion = True
                                    descriptor = Interlocked.Increment(descriptores)
                                    w.Write(New Byte() {&HE3, &HB, 0, 8, 8}) : w.Write(descriptor) : w.Write(CByte(0))
                                Case 7, 8
                                    If enTransaccion Then Ejecutar(con, If(m(p) = 7, "COMMIT", "ROLLBACK"))
                                    enTransaccion = False
                                    w.Write(New Byte() {&HE3, &HB, 0, If(m(p) = 7, 9, &HA), 0, 8}) : w.Write(descriptor)
                            End Select
                            Hecho(w, 0, 0)
                        Case 6 ' attention
                            Hecho(w, &H20, 0)
                    End Select
                    Enviar(red, CType(w.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
                ' The client closed the connection.
            End Try
        End Using
        cliente.Close()
    End Sub

    Function LeerMensaje(ByVal red As Stream, ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim m As New MemoryStream()
        Dim cabecera(7) As Byte, primero = True
        Do
            red.ReadExactly(cabecera)
            If primero Then tipo = cabecera(0) : estado = cabecera(1) : primero = False
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            red.ReadExactly(cuerpo)
            m.Write(cuerpo)
        Loop While (cabecera(1) And 1) = 0
        Return m.ToArray()
    End Function

    Sub Enviar(ByVal red As Stream, ByVal datos As Byte())
        Dim i = 0, id = 1
        Do
            Dim n = Math.Min(4088, datos.Length - i)
            red.Write(New Byte() {4, If(i + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0})
            red.Write(datos, i, n)
            i += n
            id += 1
        Loop While i < datos.Length
    End Sub

    ''' <summary>Runs the statements in SQLite and writes their result sets, or the error, then DONE.</summary>
    Sub Responder(ByVal con As SqliteConnection, ByVal sql As String, ByVal valores As IEnumerable(Of SqliteParameter), ByVal w As BinaryWriter)
        ' T-SQL's isnull(a, b) is ifnull(a, b) in SQLite.
        Using cmd As New SqliteCommand(Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase), con)
            cmd.Parameters.AddRange(valores)
            Try
                Using lector = cmd.ExecuteReader()
                    Do
                        If lector.FieldCount > 0 Then Resultado(lector, w)
                    Loop While lector.NextResult()
                    Hecho(w, If(lector.RecordsAffected >= 0, &H10, 0), Math.Max(lector.RecordsAffected, 0))
                End Using
            Catch ex As SqliteException
                ' An ERROR token of class 16: the client throws SqlException and the connection stays usable.
                Dim texto = ex.Message
                w.Write(CByte(&HAA)) : w.Write(CShort(36 + texto.Length * 2))
                w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                w.Write(CShort(texto.Length)) : w.Write(Encoding.Unicode.GetBytes(texto))
                Nombre(w, "ServidorSql") : Nombre(w, "") : w.Write(1)
                Hecho(w, 2, 0)
            End Try
        End Using
    End Sub

    Sub Resultado(ByVal lector As SqliteDataReader, ByVal w As BinaryWriter)
        Dim filas As New List(Of Object())
        Dim n = lector.FieldCount
        Do While lector.Read()
            Dim fila(n - 1) As Object
            lector.GetValues(fila)
            filas.Add(fila)
        Loop
        ' A column is bigint when all its values are integers, else nvarchar (also when it is all NULL).
        Dim entero(n - 1) As Boolean
        w.Write(CByte(&H81)) : w.Write(CShort(n))
        For c = 0 To n - 1
            Dim columna = c
            entero(c) = filas.Any(Function(f) TypeOf f(columna) Is Long) AndAlso
                        filas.All(Function(f) TypeOf f(columna) Is Long OrElse TypeOf f(columna) Is DBNull)
            w.Write(0) : w.Write(CShort(9))
            If entero(c) Then w.Write(New Byte() {&H26, 8}) Else w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Colacion)
            Nombre(w, lector.GetName(c))
        Next
        For Each fila In filas
            w.Write(CByte(&HD1))
            For c = 0 To n - 1
                If entero(c) Then
                    If TypeOf fila(c) Is DBNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CLng(fila(c)))
                ElseIf TypeOf fila(c) Is DBNull Then
                    w.Write(&HFFFFUS)
                Else
                    Dim texto = Encoding.Unicode.GetBytes(fila(c).ToString())
                    w.Write(CUShort(texto.Length)) : w.Write(texto)
                End If
            Next
        Next
        ' More follows; the row count of writes goes on the last DONE only.
        Hecho(w, 1, 0)
    End Sub

    Sub Nombre(ByVal w As BinaryWriter, ByVal texto As String)
        w.Write(CByte(texto.Length)) : w.Write(Encoding.Unicode.GetBytes(texto))
    End Sub

    Sub Hecho(ByVal w As BinaryWriter, ByVal estado As Integer, ByVal filas As Long)
        w.Write(CByte(&HFD)) : w.Write(CShort(estado)) : w.Write(CShort(0)) : w.Write(filas)
    End Sub
End Module
