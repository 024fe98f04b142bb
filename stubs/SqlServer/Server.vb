' Stand-in for Microsoft SQL Server: accepts the TDS 7.4 connections of System.Data.SqlClient (no encryption)
' and runs what they send on a private MariaDB instance through MySqlConnector.
' Usage: SqlServer [port (1433)] [MariaDB socket path (else $SQLSERVER_SOCKET, else /run/mysqld/mysqld.sock)]
' $SQLSERVER_TRACE=1 prints every request on standard output.
Module Programma
    Public SocketPath As String
    Public Trace As Boolean = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") = "1"

    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        SocketPath = If(args.Length > 1, args(1), If(Environment.GetEnvironmentVariable("SQLSERVER_SOCKET"), "/run/mysqld/mysqld.sock"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, MariaDB socket {SocketPath}")
        Dim spid = 50
        Do
            Dim client = listener.AcceptTcpClient()
            spid = If(spid >= 32000, 51, spid + 1)
            Dim s As New Sessione(client, spid)
            Dim t As New Threading.Thread(AddressOf s.Esegui) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Public Sub Log(testo As String)
        Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {testo}")
    End Sub
End Module

' One client connection: reads TDS messages, answers them, holds one MariaDB connection after login.
Class Sessione
    Private ReadOnly client As TcpClient, rete As NetworkStream, spid As Integer
    Private db As MySqlConnection, tx As MySqlTransaction, txId As Long, chiavi As Boolean
    Private Shared ReadOnly OpzioniClient As New Regex("\bSET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*(;|$)", RegexOptions.IgnoreCase)
    Private packetSize As Integer = 4096, packetId As Byte
    Private ReadOnly buf As New MemoryStream
    Private ReadOnly w As New BinaryWriter(buf, Encoding.Unicode)

    Sub New(c As TcpClient, id As Integer)
        client = c : rete = c.GetStream() : spid = id
        client.NoDelay = True
    End Sub

    Sub Esegui()
        Try
            Do
                Dim tipo As Byte, stato As Byte
                Dim m = LeggiMessaggio(tipo, stato)
                If m Is Nothing Then Exit Do
                ' SQL Server resets the whole session when a request carries the reset-connection
                ' flag. Here only an open transaction is rolled back, and SET options and
                ' temporary tables on the MariaDB connection stay as they were.
                If (stato And &H8) <> 0 AndAlso tx IsNot Nothing Then Annulla() ' reset connection
                Try
                    Select Case tipo
                        Case 18 : PreLogin()
                        Case 16 : If Not Login(m) Then Exit Do
                        Case 1 : Batch(m)
                        Case 3 : Rpc(m)
                        Case 14 : Transazione(m)
                        Case 6 : Fatto(&HFD, &H20, 0, 0) : Spedisci(True) ' ATTENTION
                        Case Else : Throw New NotSupportedException($"TDS message type {tipo} is not supported")
                    End Select
                Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException)
                    Log($"spid {spid}: {ex}")
                    buf.SetLength(0)
                    Errore(50000, "SQL Server stand-in: " & ex.Message) : Fatto(&HFD, 2, 0, 0) : Spedisci(True)
                End Try
                If db IsNot Nothing AndAlso db.State <> ConnectionState.Open Then Exit Do
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Log($"spid {spid}: {ex}")
        Finally
            Try
                db?.Dispose()
            Catch
            End Try
            client.Dispose()
        End Try
    End Sub

    ' ---- packets ----
    Private Function LeggiMessaggio(ByRef tipo As Byte, ByRef stato As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        stato = 0
        Do
            If Not LeggiTutto(h, 8) Then Return Nothing
            tipo = h(0) : stato = stato Or h(1)
            Dim dati(((CInt(h(2)) << 8) Or h(3)) - 9) As Byte
            If Not LeggiTutto(dati, dati.Length) Then Return Nothing
            ms.Write(dati, 0, dati.Length)
        Loop Until (h(1) And 1) = 1
        Return ms.ToArray()
    End Function

    Private Function LeggiTutto(b As Byte(), n As Integer) As Boolean
        Dim pos = 0
        While pos < n
            Dim r = rete.Read(b, pos, n - pos)
            If r = 0 Then Return False
            pos += r
        End While
        Return True
    End Function

    ' Sends the buffered tokens in packets; keeps a partial packet unless finale.
    Private Sub Spedisci(finale As Boolean)
        Dim dati = buf.GetBuffer(), n = CInt(buf.Length), pos = 0, max = packetSize - 8
        While n - pos > max OrElse (finale AndAlso pos < n)
            Dim len = Math.Min(max, n - pos), ultimo = finale AndAlso pos + len = n
            packetId = CByte((packetId + 1) And 255)
            Dim h = New Byte() {4, CByte(If(ultimo, 1, 0)), CByte((len + 8) >> 8), CByte((len + 8) And 255), CByte(spid >> 8), CByte(spid And 255), packetId, 0}
            rete.Write(h, 0, 8) : rete.Write(dati, pos, len)
            pos += len
        End While
        Dim resto = dati.AsSpan(pos, n - pos).ToArray()
        buf.SetLength(0) : buf.Write(resto, 0, resto.Length)
    End Sub

    ' ---- tokens ----
    Private Sub Token(tipo As Byte, corpo As Action(Of BinaryWriter))
        Using ms As New MemoryStream, bw As New BinaryWriter(ms, Encoding.Unicode)
            corpo(bw)
            w.Write(tipo) : w.Write(CUShort(ms.Length)) : w.Write(ms.ToArray())
        End Using
    End Sub

    Private Sub EnvChange(tipo As Byte, nuovo As Byte(), vecchio As Byte())
        Token(&HE3, Sub(b)
                        b.Write(tipo) : b.Write(CByte(nuovo.Length)) : b.Write(nuovo) : b.Write(CByte(vecchio.Length)) : b.Write(vecchio)
                    End Sub)
    End Sub

    Private Sub EnvChange(tipo As Byte, nuovo As String, vecchio As String)
        Token(&HE3, Sub(b)
                        b.Write(tipo) : b.Write(CByte(nuovo.Length)) : b.Write(nuovo.ToCharArray()) : b.Write(CByte(vecchio.Length)) : b.Write(vecchio.ToCharArray())
                    End Sub)
    End Sub

    Private Sub Errore(numero As Integer, testo As String, Optional classe As Byte = 16)
        If testo.Length > 4000 Then testo = testo.Substring(0, 4000)
        Token(&HAA, Sub(b)
                        b.Write(numero) : b.Write(CByte(1)) : b.Write(classe)
                        b.Write(CUShort(testo.Length)) : b.Write(testo.ToCharArray())
                        b.Write(CByte(9)) : b.Write("SQLSERVER".ToCharArray()) : b.Write(CByte(0)) : b.Write(1)
                    End Sub)
    End Sub

    ' DONE (FD), DONEPROC (FE), DONEINPROC (FF): status 1 more, 2 error, &H10 count, &H20 attention.
    Private Sub Fatto(token As Byte, stato As Integer, comando As Integer, righe As Long)
        w.Write(token) : w.Write(CUShort(stato)) : w.Write(CUShort(comando)) : w.Write(righe)
    End Sub

    ' ---- PRELOGIN and LOGIN7 ----
    Private Sub PreLogin()
        ' options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off); 5 bytes each + terminator = 26
        Dim opzioni = New Byte()() {New Byte() {16, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, BitConverter.GetBytes(spid), New Byte() {0}}
        Dim pos = 26
        For i = 0 To 4
            w.Write(CByte(i)) : w.Write(CByte(pos >> 8)) : w.Write(CByte(pos And 255)) : w.Write(CByte(0)) : w.Write(CByte(opzioni(i).Length))
            pos += opzioni(i).Length
        Next
        w.Write(CByte(255))
        For Each o In opzioni : w.Write(o) : Next
        Spedisci(True)
    End Sub

    Private Function Login(m As Byte()) As Boolean
        Dim campo = Function(p As Integer) Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, p), BitConverter.ToUInt16(m, p + 2) * 2)
        Dim utente = campo(40), database = campo(68)
        Dim pw = m.AsSpan(BitConverter.ToUInt16(m, 44), BitConverter.ToUInt16(m, 46) * 2).ToArray()
        For i = 0 To pw.Length - 1
            Dim b = pw(i) Xor &HA5
            pw(i) = CByte(((b << 4) Or (b >> 4)) And 255)
        Next
        Dim richiesto = BitConverter.ToInt32(m, 8)
        Dim csb As New MySqlConnectionStringBuilder With {
            .Server = SocketPath, .ConnectionProtocol = MySqlConnectionProtocol.UnixSocket,
            .UserID = utente, .Password = Encoding.Unicode.GetString(pw), .Database = database,
            .AllowUserVariables = True, .ConvertZeroDateTime = True, .IgnoreCommandTransaction = True,
            .Pooling = True, .DefaultCommandTimeout = 0, .SslMode = MySqlSslMode.None}
        Try
            db = New MySqlConnection(csb.ConnectionString)
            db.Open()
        Catch ex As Exception
            Log($"spid {spid}: login of '{utente}' failed: {ex.Message}")
            db?.Dispose() : db = Nothing
            Errore(18456, $"Login failed for user '{utente}'. {ex.Message}", 14)
            Fatto(&HFD, 2, 0, 0) : Spedisci(True)
            Return False
        End Try
        If richiesto >= 512 AndAlso richiesto <= 32767 Then packetSize = richiesto
        If database <> "" Then EnvChange(1, database, "master")
        EnvChange(7, Tipi.Collazione, New Byte() {})
        Token(&HAD, Sub(b)
                        b.Write(CByte(1)) : b.Write(New Byte() {&H74, 0, 0, 4})
                        b.Write(CByte(20)) : b.Write("Microsoft SQL Server".ToCharArray()) : b.Write(New Byte() {16, 0, 7, 208})
                    End Sub)
        EnvChange(4, packetSize.ToString(), "4096")
        Fatto(&HFD, 0, 0, 0) : Spedisci(True)
        Return True
    End Function

    ' ---- requests ----
    ' SqlClient's own SET FMTONLY / NO_BROWSETABLE (CommandBehavior.SchemaOnly, KeyInfo) are dropped; NO_BROWSETABLE ON sends key info.
    Private Function NuovoComando(sql As String) As MySqlCommand
        If Trace Then Log($"spid {spid}: {sql}")
        chiavi = False
        sql = OpzioniClient.Replace(sql, Function(o)
                                             chiavi = chiavi OrElse (o.Groups(1).Value.ToUpper() = "NO_BROWSETABLE" AndAlso o.Groups(2).Value.ToUpper() = "ON")
                                             Return ""
                                         End Function)
        Return New MySqlCommand(sql, db, tx) With {.CommandTimeout = 0}
    End Function

    Private Sub Batch(m As Byte())
        Dim inizio = CInt(BitConverter.ToUInt32(m, 0))
        Using cmd = NuovoComando(Encoding.Unicode.GetString(m, inizio, m.Length - inizio))
            Esegui(cmd, False, True)
        End Using
        Spedisci(True)
    End Sub

    Private Sub Rpc(m As Byte())
        Dim r As New BinaryReader(New MemoryStream(m), Encoding.Unicode)
        r.BaseStream.Position = BitConverter.ToUInt32(m, 0)
        Do
            Dim nome As String, lung = r.ReadUInt16()
            If lung = &HFFFF Then
                Dim id = r.ReadUInt16()
                nome = If(id = 10, "sp_executesql", $"procedure id {id}")
            Else
                nome = New String(r.ReadChars(lung))
            End If
            r.ReadUInt16() ' option flags
            Dim parametri As New List(Of MySqlParameter)
            Dim ultimo = True
            While r.BaseStream.Position < m.Length
                Dim nl = r.ReadByte()
                If nl >= &H80 Then ultimo = False : Exit While ' next RPC of a batch
                Dim p As New MySqlParameter With {.ParameterName = New String(r.ReadChars(nl))}
                If (r.ReadByte() And 1) = 1 Then p.Direction = ParameterDirection.InputOutput
                p.Value = Tipi.LeggiValore(r)
                parametri.Add(p)
            End While
            nome = nome.Trim().Replace("[", "").Replace("]", "")
            If nome.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then nome = nome.Substring(4)
            If nome.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse nome.Equals("sys.sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Using cmd = NuovoComando(If(parametri.Count > 0, CStr(parametri(0).Value), ""))
                    For i = 2 To parametri.Count - 1
                        parametri(i).Direction = ParameterDirection.Input ' OUTPUT parameters are not returned
                        cmd.Parameters.Add(parametri(i))
                    Next
                    Esegui(cmd, True, ultimo)
                End Using
            ElseIf nome.StartsWith("procedure id") Then
                ' Well-known procedure ids other than sp_executesql's (10), such as those
                ' SqlClient uses for prepared statements, are refused here, while SQL Server runs
                ' them.
                Throw New NotSupportedException($"RPC {nome} is not supported")
            Else
                Using cmd = NuovoComando(nome)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddRange(parametri.ToArray())
                    Esegui(cmd, True, ultimo)
                End Using
            End If
            If ultimo Then Exit Do
        Loop
        Spedisci(True)
    End Sub

    ' Runs a command and sends each result set (COLMETADATA, ROW..., DONE) and the final DONE or DONEPROC.
    Private Sub Esegui(cmd As MySqlCommand, rpc As Boolean, ultimo As Boolean)
        Dim fine As Byte = If(rpc, CByte(&HFE), CByte(&HFD)), interno As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Dim altro = If(ultimo, 0, 1)
        Try
            Dim affette = -1
            If cmd.CommandText.Trim() <> "" Then
                Using rd = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then
                            Dim colonne = Tipi.Colonne(rd)
                            Tipi.ScriviMetadati(w, colonne, chiavi)
                            Dim righe As Long = 0
                            While rd.Read()
                                Tipi.ScriviRiga(w, rd, colonne)
                                righe += 1
                                If buf.Length > packetSize Then Spedisci(False)
                            End While
                            Fatto(interno, &H11, &HC1, righe)
                        End If
                    Loop While rd.NextResult()
                    affette = rd.RecordsAffected
                End Using
            End If
            ' The return status is always 0 and no RETURNVALUE tokens follow. A stored procedure's
            ' return value and any output parameters therefore never reach the client, unlike with
            ' SQL Server.
            If rpc Then w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS
            ' A batch of several statements ends with a single DONE carrying the total from
            ' RecordsAffected. SQL Server sends a DONE for each statement with its own row count.
            Fatto(fine, altro Or If(affette >= 0, &H10, 0), &HC3, Math.Max(affette, 0))
        Catch ex As Exception
            Dim numero = If(TypeOf ex Is MySqlException, DirectCast(ex, MySqlException).Number, 50000)
            Log($"spid {spid}: error {numero} {ex.Message} [{cmd.CommandText}]")
            ' Only duplicate-key (1062) and deadlock (1213) errors are given SQL Server's numbers
            ' (2627 and 1205). Any other failure keeps MariaDB's own error number, or 50000, so
            ' code matching SQL Server error numbers will not recognise it.
            Errore(If(numero = 1062, 2627, If(numero = 1213, 1205, numero)), ex.Message)
            Fatto(fine, altro Or 2, 0, 0)
        End Try
    End Sub

    ' Transaction manager requests: begin (5), commit (7), rollback (8), save point (9).
    Private Sub Transazione(m As Byte())
        Dim p = CInt(BitConverter.ToUInt32(m, 0)), richiesta = BitConverter.ToUInt16(m, p)
        Dim vecchio = BitConverter.GetBytes(txId)
        Try
            Select Case richiesta
                Case 5
                    If tx IsNot Nothing Then Throw New InvalidOperationException("A transaction is already open")
                    Dim livelli = {IsolationLevel.Unspecified, IsolationLevel.ReadUncommitted, IsolationLevel.ReadCommitted, IsolationLevel.RepeatableRead, IsolationLevel.Serializable, IsolationLevel.Snapshot}
                    Dim l = livelli(Math.Min(CInt(m(p + 2)), 5))
                    ' Snapshot falls back to MariaDB's default level, where SQL Server would run
                    ' the transaction under snapshot isolation.
                    tx = If(l = IsolationLevel.Unspecified OrElse l = IsolationLevel.Snapshot, db.BeginTransaction(), db.BeginTransaction(l))
                    txId += 1
                    EnvChange(8, BitConverter.GetBytes(txId), New Byte() {})
                Case 7, 8
                    If tx IsNot Nothing Then
                        ' A rollback that names a save point still undoes the whole transaction
                        ' here, because no save points exist. SQL Server would roll back only to
                        ' that point.
                        If richiesta = 7 Then tx.Commit() Else tx.Rollback()
                        tx.Dispose() : tx = Nothing
                    End If
                    EnvChange(CByte(If(richiesta = 7, 9, 10)), New Byte() {}, vecchio)
                ' A save point request records nothing yet still answers DONE without error, while
                ' SQL Server keeps the save point for a later rollback.
                Case 9
                Case Else
                    Throw New NotSupportedException($"Transaction request {richiesta} is not supported by the stand-in")
            End Select
            Fatto(&HFD, 0, 0, 0)
        Catch ex As Exception
            Errore(If(TypeOf ex Is MySqlException, DirectCast(ex, MySqlException).Number, 50000), ex.Message)
            Fatto(&HFD, 2, 0, 0)
        End Try
        Spedisci(True)
    End Sub

    Private Sub Annulla()
        Try
            tx.Rollback()
        Catch
        End Try
        tx.Dispose() : tx = Nothing
    End Sub
End Class
