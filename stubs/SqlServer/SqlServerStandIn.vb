' Stand-in for SQL Server. A small TDS 7.4 server on a loopback port, answering Mono's SqlClient as far
' as it asks: PRELOGIN (no encryption), LOGIN7, SQL batches, RPC calls of sp_executesql with typed
' parameters, result sets, row counts and errors. The SQL goes on to SQLite (Mono.Data.Sqlite), one
' in-memory database per database name, each made from the given schema script on first use.
Namespace Stubs

    Public Class SqlServerStandIn
        Implements IDisposable

        Private Const DoneMore As UShort = &H1US, DoneError As UShort = &H2US, DoneCount As UShort = &H10US, DoneAttn As UShort = &H20US
        Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}  ' Latin1 general, case-insensitive, sort id 52
        Private ReadOnly _schema As String
        Private ReadOnly _databases As New Dictionary(Of String, Mono.Data.Sqlite.SqliteConnection)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _listener As System.Net.Sockets.TcpListener

        ''' <summary>Listens on 127.0.0.1 at the port given; 0 picks a free one (see Port).</summary>
        Shared Sub New()
            Mono.Data.Sqlite.SqliteFunction.RegisterFunction(GetType(NewIdFunction))
        End Sub

        Public Sub New(ByVal schemaScript As String, Optional ByVal port As Integer = 0)
            _schema = schemaScript
            _listener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, port)
            _listener.Start()
            Dim accept As New System.Threading.Thread(AddressOf AcceptLoop)
            accept.IsBackground = True
            accept.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(_listener.LocalEndpoint, System.Net.IPEndPoint).Port
            End Get
        End Property

        ''' <summary>The Data Source of a connection string that reaches this server.</summary>
        Public ReadOnly Property DataSource As String
            Get
                Return "127.0.0.1," & Port
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Stop()
        End Sub

        Private Sub AcceptLoop()
            Try
                Do
                    Dim client As System.Net.Sockets.TcpClient = _listener.AcceptTcpClient()
                    Dim worker As New System.Threading.Thread(Sub() Serve(client))
                    worker.IsBackground = True
                    worker.Start()
                Loop
            Catch ex As System.Net.Sockets.SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        ' One client connection: read a message, answer it, until the client goes.
        Private Sub Serve(ByVal client As System.Net.Sockets.TcpClient)
            Dim stream As System.IO.Stream = client.GetStream()
            Dim loginDatabase As String = "master", database As String = "master", packetSize As Integer = 4096
            Try
                Do
                    Dim type As Byte, status As Byte
                    Dim payload As Byte() = ReadMessage(stream, type, status)
                    If payload Is Nothing Then Exit Do
                    ' On a reset, only the database returns to the login one. SQL Server also
                    ' clears the rest of the session state, such as temporary tables and SET
                    ' options.
                    If (status And &H8) <> 0 Then database = loginDatabase  ' the client reset the pooled connection
                    Dim ms As New System.IO.MemoryStream
                    Dim w As New System.IO.BinaryWriter(ms, System.Text.Encoding.Unicode)
                    Try
                        Select Case type
                            Case &H12  ' PRELOGIN
                                WritePrelogin(w)
                            Case &H10  ' LOGIN7
                                ' Any login is accepted, since user name and password are never
                                ' read. SQL Server rejects a login it cannot authenticate.
                                packetSize = BitConverter.ToInt32(payload, 8)
                                loginDatabase = LoginText(payload, 68)
                                If loginDatabase = "" Then loginDatabase = "master"
                                database = loginDatabase
                                ' An unknown database name is created from the schema script
                                ' rather than refused. SQL Server fails a login to a database that
                                ' does not exist.
                                GetDatabase(database)
                                WriteEnvChange(w, 1, database, "master")
                                WriteCollation(w)
                                WriteLoginAck(w)
                                WriteEnvChange(w, 4, CStr(packetSize), "4096")
                                WriteDone(w, &HFD, 0, 0, 0)
                            Case &H1  ' SQL batch
                                Dim headers As Integer = BitConverter.ToInt32(payload, 0)
                                Dim sql As String = System.Text.Encoding.Unicode.GetString(payload, headers, payload.Length - headers)
                                Dim use As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sql, "^\s*use\s+\[?([^\]\s;]+)\]?\s*;?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                ' USE likewise creates an unknown database on the spot, where SQL
                                ' Server raises an error.
                                If use.Success Then
                                    GetDatabase(use.Groups(1).Value)
                                    WriteEnvChange(w, 1, use.Groups(1).Value, database)
                                    database = use.Groups(1).Value
                                    WriteDone(w, &HFD, 0, 0, 0)
                                Else
                                    Execute(w, database, sql, Nothing, False)
                                End If
                            Case &H3  ' RPC
                                ExecuteRpc(w, database, payload)
                            Case &H6  ' attention
                                ' Each request has already run to its end before the next message
                                ' is read, so attention only gets its acknowledging DONE and
                                ' cancels nothing. SQL Server stops the running batch.
                                WriteDone(w, &HFD, DoneAttn, 0, 0)
                            Case Else
                                ' Other message types, such as transaction manager requests, end
                                ' in an error here, while SQL Server serves them.
                                Throw New NotSupportedException("The stand-in does not take TDS messages of type " & type & ".")
                        End Select
                    Catch ex As Exception
                        ' Every failure goes out as error 50000 with class 16, whatever its cause.
                        ' SQL Server gives each error its own number and severity.
                        WriteError(w, 50000, ex.Message)
                        WriteDone(w, &HFD, DoneError, 0, 0)
                    End Try
                    w.Flush()
                    SendMessage(stream, ms.ToArray(), packetSize)
                Loop
            Catch ex As System.IO.IOException
            Catch ex As ObjectDisposedException
            Finally
                client.Close()
            End Try
        End Sub

        ' A message is one or more packets; the last has the end-of-message bit. Nothing at the end.
        Private Shared Function ReadMessage(ByVal stream As System.IO.Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
            Dim message As New System.IO.MemoryStream
            Dim first As Boolean = True
            Do
                Dim header As Byte() = ReadExactly(stream, 8)
                If header Is Nothing Then Return Nothing
                If first Then type = header(0) : status = header(1) : first = False
                Dim body As Byte() = ReadExactly(stream, (CInt(header(2)) << 8 Or header(3)) - 8)
                If body Is Nothing Then Return Nothing
                message.Write(body, 0, body.Length)
                If (header(1) And &H1) <> 0 Then Return message.ToArray()
            Loop
        End Function

        Private Shared Function ReadExactly(ByVal stream As System.IO.Stream, ByVal count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim done As Integer = 0
            While done < count
                Dim n As Integer = stream.Read(buffer, done, count - done)
                If n <= 0 Then Return Nothing
                done += n
            End While
            Return buffer
        End Function

        ' The answer goes out as tabular-result packets (type 4) of at most the agreed packet size.
        Private Shared Sub SendMessage(ByVal stream As System.IO.Stream, ByVal data As Byte(), ByVal packetSize As Integer)
            Dim chunk As Integer = Math.Max(512, packetSize) - 8
            Dim offset As Integer = 0, packetId As Integer = 1
            Do
                Dim length As Integer = Math.Min(chunk, data.Length - offset)
                Dim last As Boolean = offset + length >= data.Length
                Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((length + 8) >> 8), CByte((length + 8) And &HFF), 0, 51, CByte(packetId And &HFF), 0}
                stream.Write(header, 0, 8)
                stream.Write(data, offset, length)
                offset += length
                packetId += 1
                If last Then Exit Do
            Loop
            stream.Flush()
        End Sub

        ' PRELOGIN answer: VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT = 0, MARS = off.
        Private Shared Sub WritePrelogin(ByVal w As System.IO.BinaryWriter)
            ' Encryption is always refused, so only a client that accepts an unencrypted
            ' connection gets through. SQL Server can offer TLS.
            Dim options As Byte()() = {New Byte() {12, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
            Dim tokens As Byte() = {0, 1, 2, 4}
            Dim offset As Integer = tokens.Length * 5 + 1
            For i As Integer = 0 To tokens.Length - 1
                w.Write(New Byte() {tokens(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)})
                offset += options(i).Length
            Next
            w.Write(CByte(&HFF))
            For Each o As Byte() In options
                w.Write(o)
            Next
        End Sub

        ' A text field of LOGIN7: its offset and length (in characters) stand at the given place.
        Private Shared Function LoginText(ByVal login As Byte(), ByVal place As Integer) As String
            Return System.Text.Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, place), BitConverter.ToUInt16(login, place + 2) * 2)
        End Function

        Private Shared Sub WriteLoginAck(ByVal w As System.IO.BinaryWriter)
            Dim name As String = "SQL Server stand-in"
            w.Write(CByte(&HAD))
            w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
            w.Write(New Byte() {1, &H74, 0, 0, 4})  ' SQL interface, TDS 7.4 (high byte first)
            WriteBVarChar(w, name)
            w.Write(New Byte() {12, 0, 7, &HD0})
        End Sub

        Private Shared Sub WriteEnvChange(ByVal w As System.IO.BinaryWriter, ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
            w.Write(CByte(&HE3))
            w.Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2))
            w.Write(type)
            WriteBVarChar(w, newValue)
            WriteBVarChar(w, oldValue)
        End Sub

        Private Shared Sub WriteCollation(ByVal w As System.IO.BinaryWriter)
            w.Write(CByte(&HE3))
            w.Write(CUShort(3 + Collation.Length))
            w.Write(CByte(7))
            w.Write(CByte(Collation.Length))
            w.Write(Collation)
            w.Write(CByte(0))
        End Sub

        Private Shared Sub WriteBVarChar(ByVal w As System.IO.BinaryWriter, ByVal text As String)
            w.Write(CByte(text.Length))
            w.Write(System.Text.Encoding.Unicode.GetBytes(text))
        End Sub

        ' DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF).
        Private Shared Sub WriteDone(ByVal w As System.IO.BinaryWriter, ByVal token As Byte, ByVal status As UShort, ByVal command As UShort, ByVal count As Long)
            w.Write(token)
            w.Write(status)
            w.Write(command)
            w.Write(count)
        End Sub

        Private Shared Sub WriteError(ByVal w As System.IO.BinaryWriter, ByVal number As Integer, ByVal message As String)
            Dim server As String = "stand-in"
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
            w.Write(number)
            w.Write(CByte(1))   ' state
            w.Write(CByte(16))  ' class: an error the user can correct, raised as SqlException
            w.Write(CUShort(message.Length))
            w.Write(System.Text.Encoding.Unicode.GetBytes(message))
            WriteBVarChar(w, server)
            WriteBVarChar(w, "")
            w.Write(1)
        End Sub

        ' RPC: sp_executesql (procedure id 10 or by name) with its statement, declarations, then values.
        Private Sub ExecuteRpc(ByVal w As System.IO.BinaryWriter, ByVal database As String, ByVal p As Byte())
            Dim pos As Integer = BitConverter.ToInt32(p, 0)
            Dim nameLength As Integer = BitConverter.ToUInt16(p, pos)
            Dim name As String = "sp_executesql"
            pos += 2
            If nameLength = &HFFFF Then
                If BitConverter.ToUInt16(p, pos) <> 10 Then name = "procedure " & BitConverter.ToUInt16(p, pos)
                pos += 2
            Else
                name = System.Text.Encoding.Unicode.GetString(p, pos, nameLength * 2)
                pos += nameLength * 2
            End If
            ' sp_executesql is the only procedure run. SQL Server executes any stored procedure an
            ' RPC names.
            If Not name.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Could not find stored procedure '" & name & "'.")
            End If
            pos += 2  ' option flags
            Dim names As New List(Of String), values As New List(Of Object)
            While pos < p.Length AndAlso p(pos) <> &HFF AndAlso p(pos) <> &H80
                Dim length As Integer = p(pos)
                names.Add(System.Text.Encoding.Unicode.GetString(p, pos + 1, length * 2))
                pos += 1 + length * 2 + 1  ' name, status flags
                values.Add(ReadValue(p, pos))
            End While
            Dim parameters As New List(Of KeyValuePair(Of String, Object))
            ' Values are bound by name only, and the declaration list is not parsed. The values
            ' therefore keep the types they arrived with instead of being converted to the
            ' declared SQL types, as SQL Server converts them.
            For i As Integer = 2 To names.Count - 1
                parameters.Add(New KeyValuePair(Of String, Object)(names(i), values(i)))
            Next
            Execute(w, database, CStr(values(0)), parameters, True)
        End Sub

        ' A parameter value after its TYPE_INFO; pos moves past it.
        Private Shared Function ReadValue(ByVal p As Byte(), ByRef pos As Integer) As Object
            Dim type As Byte = p(pos)
            pos += 1
            Select Case type
                Case &H26, &H68, &H6D, &H6E, &H6F, &H24  ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                    Dim length As Integer = p(pos + 1)
                    pos += 2
                    If length = 0 Then Return DBNull.Value
                    Dim at As Integer = pos
                    pos += length
                    Select Case type
                        Case &H26
                            Select Case length
                                Case 1 : Return CInt(p(at))
                                Case 2 : Return CInt(BitConverter.ToInt16(p, at))
                                Case 4 : Return BitConverter.ToInt32(p, at)
                                Case Else : Return BitConverter.ToInt64(p, at)
                            End Select
                        Case &H68 : Return p(at) <> 0
                        Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(p, at)), BitConverter.ToDouble(p, at))
                        Case &H6E : Return If(length = 4, BitConverter.ToInt32(p, at), (CLng(BitConverter.ToInt32(p, at)) << 32) Or BitConverter.ToUInt32(p, at + 4)) / 10000D
                        Case &H6F
                            If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(p, at)).AddMinutes(BitConverter.ToUInt16(p, at + 2))
                            Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(p, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(p, at + 4) * 10 / 3.0))
                        Case Else
                            Dim bytes(15) As Byte
                            Array.Copy(p, at, bytes, 0, 16)
                            ' A GUID parameter reaches SQLite as upper-case text rather than as a
                            ' uniqueidentifier.
                            Return New Guid(bytes).ToString().ToUpperInvariant()
                    End Select
                Case &H6A, &H6C  ' DECIMALN, NUMERICN
                    Dim scale As Byte = p(pos + 2)
                    Dim length As Integer = p(pos + 3)
                    pos += 4
                    If length = 0 Then Return DBNull.Value
                    Dim magnitude(15) As Byte
                    Array.Copy(p, pos + 1, magnitude, 0, length - 1)
                    Dim value As New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), p(pos) = 0, scale)
                    pos += length
                    Return value
                Case &HE7, &HEF, &HA7, &HAF  ' NVARCHAR, NCHAR, VARCHAR, CHAR
                    Dim plp As Boolean = BitConverter.ToUInt16(p, pos) = &HFFFF
                    pos += 2 + 5  ' maximum length, collation
                    Dim bytes As Byte() = ReadBytes(p, pos, plp)
                    If bytes Is Nothing Then Return DBNull.Value
                    If type = &HE7 OrElse type = &HEF Then Return System.Text.Encoding.Unicode.GetString(bytes)
                    Return System.Text.Encoding.GetEncoding(1252).GetString(bytes)
                Case &HA5, &HAD  ' VARBINARY, BINARY
                    Dim plp As Boolean = BitConverter.ToUInt16(p, pos) = &HFFFF
                    pos += 2
                    Dim bytes As Byte() = ReadBytes(p, pos, plp)
                    If bytes Is Nothing Then Return DBNull.Value
                    Return bytes
                Case Else
                    Throw New NotSupportedException("The stand-in does not take parameters of TDS type 0x" & Hex(type) & ".")
            End Select
        End Function

        ' A USHORT-length value, or a PLP one (total length, then chunks up to a zero-length one).
        Private Shared Function ReadBytes(ByVal p As Byte(), ByRef pos As Integer, ByVal plp As Boolean) As Byte()
            Dim result As New System.IO.MemoryStream
            If Not plp Then
                Dim length As Integer = BitConverter.ToUInt16(p, pos)
                pos += 2
                If length = &HFFFF Then Return Nothing
                result.Write(p, pos, length)
                pos += length
                Return result.ToArray()
            End If
            Dim total As ULong = BitConverter.ToUInt64(p, pos)
            pos += 8
            If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
            Do
                Dim chunk As Integer = CInt(BitConverter.ToUInt32(p, pos))
                pos += 4
                If chunk = 0 Then Return result.ToArray()
                result.Write(p, pos, chunk)
                pos += chunk
            Loop
        End Function

        ' The database of this name, made from the schema script when first asked for.
        Private Function GetDatabase(ByVal name As String) As Mono.Data.Sqlite.SqliteConnection
            SyncLock _databases
                Dim db As Mono.Data.Sqlite.SqliteConnection = Nothing
                If Not _databases.TryGetValue(name, db) Then
                    db = New Mono.Data.Sqlite.SqliteConnection("Data Source=:memory:")
                    db.Open()
                    Using command As Mono.Data.Sqlite.SqliteCommand = db.CreateCommand()
                        command.CommandText = _schema & ";" & vbLf &
                            "ATTACH ':memory:' AS INFORMATION_SCHEMA;" &
                            "CREATE TABLE INFORMATION_SCHEMA.TABLE_CONSTRAINTS (CONSTRAINT_NAME, TABLE_NAME, CONSTRAINT_TYPE);" &
                            "CREATE TABLE INFORMATION_SCHEMA.KEY_COLUMN_USAGE (CONSTRAINT_NAME, TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION);"
                        command.ExecuteNonQuery()
                    End Using
                    _databases.Add(name, db)
                End If
                Return db
            End SyncLock
        End Function

        ' Runs the SQL on SQLite and writes its result sets, row count and errors as TDS tokens.
        Private Sub Execute(ByVal w As System.IO.BinaryWriter, ByVal database As String, ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal isRpc As Boolean)
            Dim doneToken As Byte = If(isRpc, CByte(&HFF), CByte(&HFD))
            Dim failed As Boolean = False
            Dim db As Mono.Data.Sqlite.SqliteConnection = GetDatabase(database)
            SyncLock db
                Try
                    Using command As Mono.Data.Sqlite.SqliteCommand = db.CreateCommand()
                        ' Only TABLE_CONSTRAINTS and KEY_COLUMN_USAGE exist here, rebuilt before
                        ' each query that names INFORMATION_SCHEMA and listing primary keys alone.
                        ' SQL Server has many more views and also lists foreign, unique and check
                        ' constraints.
                        If sql.IndexOf("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) >= 0 Then
                            ' The primary keys of the tables, from SQLite's table_info, as SQL Server lists them.
                            command.CommandText = "DELETE FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS; DELETE FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE;" &
                                "INSERT INTO INFORMATION_SCHEMA.TABLE_CONSTRAINTS SELECT DISTINCT 'PK_' || m.name, m.name, 'PRIMARY KEY' FROM main.sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table' AND p.pk > 0;" &
                                "INSERT INTO INFORMATION_SCHEMA.KEY_COLUMN_USAGE SELECT 'PK_' || m.name, m.name, p.name, p.pk FROM main.sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table' AND p.pk > 0;"
                            command.ExecuteNonQuery()
                        End If
                        ' Apart from TOP, the SQL goes to SQLite unchanged, so T-SQL that SQLite's
                        ' dialect lacks fails with an error instead of running.
                        command.CommandText = RewriteTop(sql)
                        If parameters IsNot Nothing Then
                            For Each parameter As KeyValuePair(Of String, Object) In parameters
                                command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                            Next
                        End If
                        Using reader As Mono.Data.Sqlite.SqliteDataReader = command.ExecuteReader()
                            Do
                                If reader.FieldCount > 0 Then WriteResultSet(w, reader, doneToken)
                            Loop While reader.NextResult()
                            ' A count is sent only when the text holds INSERT, UPDATE or DELETE,
                            ' and as one total for the whole batch. SQL Server reports a count
                            ' after each such statement unless NOCOUNT is on.
                            If System.Text.RegularExpressions.Regex.IsMatch(sql, "(^|;)\s*(insert|update|delete)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) AndAlso reader.RecordsAffected >= 0 Then
                                WriteDone(w, doneToken, DoneMore Or DoneCount, &HC3, reader.RecordsAffected)
                            End If
                        End Using
                    End Using
                Catch ex As Mono.Data.Sqlite.SqliteException
                    WriteError(w, 50000, System.Text.RegularExpressions.Regex.Replace(ex.Message, "^SQLite error\s*", ""))
                    failed = True
                End Try
            End SyncLock
            If isRpc Then
                w.Write(CByte(&H79))  ' RETURNSTATUS
                w.Write(If(failed, 1, 0))
                WriteDone(w, &HFE, If(failed, DoneError, 0US), 0, 0)
            Else
                WriteDone(w, &HFD, If(failed, DoneError, 0US), 0, 0)
            End If
        End Sub

        ' SQLite has no SELECT TOP n: a single SELECT TOP n ... becomes SELECT ... LIMIT n.
        Private Shared Function RewriteTop(ByVal sql As String) As String
            ' Only a batch that is one SELECT [DISTINCT] TOP n statement is rewritten. TOP in
            ' subqueries, with PERCENT or WITH TIES, or in UPDATE and DELETE is passed on as
            ' written.
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sql, "^\s*select\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?\s+([^;]*?)\s*;?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            If Not m.Success Then Return sql
            Return "SELECT " & m.Groups(1).Value & m.Groups(3).Value & " LIMIT " & m.Groups(2).Value
        End Function

        ' COLMETADATA, one ROW per row and a DONE with the row count. A column's TDS type follows the
        ' values it holds: int, bigint, float, bit, uniqueidentifier, datetime, varbinary(max), else
        ' nvarchar(max).
        Private Shared Sub WriteResultSet(ByVal w As System.IO.BinaryWriter, ByVal reader As Mono.Data.Sqlite.SqliteDataReader, ByVal doneToken As Byte)
            Dim count As Integer = reader.FieldCount
            Dim rows As New List(Of Object())
            While reader.Read()
                Dim row(count - 1) As Object
                For i As Integer = 0 To count - 1
                    Try
                        row(i) = reader.GetValue(i)
                    Catch ex As FormatException
                        row(i) = reader.GetString(i)  ' a declared type that the stored text does not fit
                    End Try
                Next
                rows.Add(row)
            End While
            ' Column types come from the returned values, not from the declared columns. An empty
            ' result or mixed kinds give nvarchar(max), decimals go out as float, and every column
            ' is flagged nullable. SQL Server describes each column by its declared type.
            Dim kinds(count - 1) As String
            w.Write(CByte(&H81))
            w.Write(CUShort(count))
            For i As Integer = 0 To count - 1
                For Each row As Object() In rows
                    kinds(i) = Widen(kinds(i), KindOf(row(i)))
                Next
                If kinds(i) Is Nothing Then kinds(i) = "text"
                w.Write(0UI)   ' user type
                w.Write(&H9US) ' flags: nullable, updateable unknown
                Select Case kinds(i)
                    Case "int" : w.Write(New Byte() {&H26, 4})
                    Case "bigint" : w.Write(New Byte() {&H26, 8})
                    Case "float" : w.Write(New Byte() {&H6D, 8})
                    Case "bit" : w.Write(New Byte() {&H68, 1})
                    Case "guid" : w.Write(New Byte() {&H24, 16})
                    Case "datetime" : w.Write(New Byte() {&H6F, 8})
                    Case "binary" : w.Write(New Byte() {&HA5, &HFF, &HFF})
                    Case Else
                        w.Write(New Byte() {&HE7, &HFF, &HFF})
                        w.Write(Collation)
                End Select
                WriteBVarChar(w, reader.GetName(i))
            Next
            For Each row As Object() In rows
                w.Write(CByte(&HD1))
                For i As Integer = 0 To count - 1
                    WriteColumnValue(w, kinds(i), row(i))
                Next
            Next
            WriteDone(w, doneToken, DoneMore Or DoneCount, &HC1, rows.Count)
        End Sub

        Private Shared Function KindOf(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
            If TypeOf value Is Boolean Then Return "bit"
            If TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer Then Return "int"
            If TypeOf value Is Long Then Return If(CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue, "int", "bigint")
            If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then Return "float"
            If TypeOf value Is Guid Then Return "guid"
            If TypeOf value Is DateTime Then Return "datetime"
            If TypeOf value Is Byte() Then Return "binary"
            Return "text"
        End Function

        Private Shared Function Widen(ByVal kind As String, ByVal other As String) As String
            If kind Is Nothing OrElse kind = other Then Return If(other, kind)
            If other Is Nothing Then Return kind
            Dim numbers As String() = {"int", "bigint", "float"}
            If Array.IndexOf(numbers, kind) >= 0 AndAlso Array.IndexOf(numbers, other) >= 0 Then
                Return If(kind = "float" OrElse other = "float", "float", "bigint")
            End If
            Return "text"
        End Function

        Private Shared Sub WriteColumnValue(ByVal w As System.IO.BinaryWriter, ByVal kind As String, ByVal value As Object)
            Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
            If kind = "text" OrElse kind = "binary" Then
                If isNull Then w.Write(ULong.MaxValue) : Return
                Dim bytes As Byte() = If(kind = "binary", CType(value, Byte()), System.Text.Encoding.Unicode.GetBytes(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)))
                w.Write(CULng(bytes.Length))
                If bytes.Length > 0 Then
                    w.Write(bytes.Length)
                    w.Write(bytes)
                End If
                w.Write(0)
                Return
            End If
            If isNull Then w.Write(CByte(0)) : Return
            Select Case kind
                Case "int" : w.Write(CByte(4)) : w.Write(CInt(value))
                Case "bigint" : w.Write(CByte(8)) : w.Write(CLng(value))
                Case "float" : w.Write(CByte(8)) : w.Write(CDbl(value))
                Case "bit" : w.Write(CByte(1)) : w.Write(CByte(If(CBool(value), 1, 0)))
                Case "guid" : w.Write(CByte(16)) : w.Write(CType(value, Guid).ToByteArray())
                Case "datetime"
                    Dim d As DateTime = CDate(value)
                    w.Write(CByte(8))
                    w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                    w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            End Select
        End Sub

    End Class

    ' newid(): a new GUID as text, as the files' SQL asks SQL Server for one.
    <Mono.Data.Sqlite.SqliteFunction(Name:="newid", Arguments:=0, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
    Public Class NewIdFunction
        Inherits Mono.Data.Sqlite.SqliteFunction

        ''' <summary>
        ''' This newid() yields upper-case text, where SQL Server's NEWID() returns a
        ''' uniqueidentifier.
        ''' </summary>
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return Guid.NewGuid().ToString().ToUpperInvariant()
        End Function
    End Class

End Namespace
