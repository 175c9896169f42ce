' Stand-in for SQL Server, for this repository's two programs only: it listens on 127.0.0.1:1433,
' speaks the part of TDS that Mono's SqlClient sends and hands every statement to SQLite.
' Sign-in is not rebuilt: the client's NTLM answer is accepted unchecked.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Serves SqlClient's TDS messages on loopback port 1433 from two in-memory SQLite databases,
''' Northwind and Pubs, which Start rebuilds from their seed scripts. Each client runs on a pool
''' thread. Serve joins the packets of a message, Answer handles it by type under a lock on the
''' shared databases, and the reply goes back in packets of at most 4096 bytes. Stored procedures
''' are kept only as body text, keyed by database and name.
''' </summary>
Public Module SqlServerStandIn
    Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Dim Dbs As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
    Dim Procs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Dim Listener As Net.Sockets.TcpListener

    Sub Main()
        Start()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Builds both databases anew from their seed scripts; listens from the first call on.
    Public Sub Start()
        SyncLock Dbs
            Procs.Clear()
            For Each name In {"Northwind", "Pubs"}
                If Dbs.ContainsKey(name) Then Dbs(name).Close()
                Dbs(name) = New SqliteConnection("Data Source=:memory:")
                Dbs(name).Open()
                Call New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name & ".sql")), Dbs(name)).ExecuteNonQuery()
            Next
        End SyncLock
        If Listener Is Nothing Then
            Listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 1433)
            Listener.Start()
            Call New Threading.Thread(AddressOf Accept) With {.IsBackground = True}.Start()
        End If
    End Sub

    Sub Accept()
        Do
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Serve, Listener.AcceptTcpClient().GetStream())
        Loop
    End Sub

    ' Answers each message of one client; a message may span several packets, and so may the answer.
    Sub Serve(stream As Object)
        Dim s = DirectCast(stream, Stream), r As New BinaryReader(s), db = ""
        Try
            Do
                Dim p As New List(Of Byte), head As Byte()
                Do
                    head = r.ReadBytes(8)
                    If head.Length < 8 Then Return ' the client has gone
                    p.AddRange(r.ReadBytes(head(2) * 256 + head(3) - 8))
                Loop Until (head(1) And 1) = 1
                Dim w As New BinaryWriter(New MemoryStream)
                SyncLock Dbs
                    Answer(w, head(0), p.ToArray(), db)
                End SyncLock
                Dim data = DirectCast(w.BaseStream, MemoryStream).ToArray(), pos = 0
                Do
                    Dim n = Math.Min(4088, data.Length - pos)
                    s.Write(New Byte() {4, CByte(If(pos + n = data.Length, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0}, 0, 8)
                    s.Write(data, pos, n)
                    pos += n
                Loop While pos < data.Length
            Loop
        Catch ex As IOException ' the client has gone
        End Try
    End Sub

    Sub Answer(w As BinaryWriter, type As Byte, p As Byte(), ByRef db As String)
        Select Case type
            Case &H12 ' PRELOGIN: version 15.0, encryption not supported
                w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 15, 0, 0, 0, 0, 0, 2})
            Case &H10 ' LOGIN7: the database, then the SPNEGO/NTLM challenge
                db = Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, 68), BitConverter.ToUInt16(p, 70) * 2)
                Dim token = Challenge(BitConverter.ToUInt32(p, Encoding.ASCII.GetString(p).IndexOf("NTLMSSP") + 12))
                w.Write(CByte(&HED))
                w.Write(CUShort(token.Length))
                w.Write(token)
            Case &H11 ' the NTLM AUTHENTICATE: the default collation, then LOGINACK for TDS 7.4 from "SQL" 15.0
                w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 16, 0, 1, &H74, 0, 0, 4, 3})
                w.Write(Encoding.Unicode.GetBytes("SQL"))
                w.Write(15)
                Done(w, &HFD, 0, 0, 0)
            Case &H1 ' SQL batch, after its headers
                Dim h = BitConverter.ToInt32(p, 0)
                Batch(w, db, Encoding.Unicode.GetString(p, h, p.Length - h))
            Case &H3
                Rpc(w, db, p)
            Case &H6 ' ATTENTION
                Done(w, &HFD, &H20, 0, 0)
        End Select
    End Sub

    ' A SPNEGO NegTokenResp (accept-incomplete, NTLM) holding an NTLM CHALLENGE with a random server
    ' challenge; its flags are the client's, less OEM, with target info and the domain target type.
    Function Challenge(flags As UInteger) As Byte()
        Dim name = Encoding.Unicode.GetBytes("DEMO"), n = CByte(name.Length)
        Dim info = New Byte() {1, 0, n, 0}.Concat(name).Concat(New Byte() {2, 0, n, 0}).Concat(name).Concat(New Byte(3) {}).ToArray() ' computer and domain name, end
        Dim serverChallenge(7) As Byte
        Call New Random().NextBytes(serverChallenge)
        Dim w As New BinaryWriter(New MemoryStream)
        w.Write(Encoding.ASCII.GetBytes("NTLMSSP" & vbNullChar))
        w.Write(2)
        w.Write(CShort(n)) : w.Write(CShort(n)) : w.Write(56)
        w.Write(flags And Not 2UI Or &H810000UI)
        w.Write(serverChallenge)
        w.Write(0L)
        w.Write(CShort(info.Length)) : w.Write(CShort(info.Length)) : w.Write(56 + n)
        w.Write(New Byte() {10, 0, 99, 69, 0, 0, 0, 15}) ' version
        w.Write(name)
        w.Write(info)
        Dim mechs = New Byte() {&HA0, 3, 10, 1, 1, &HA1, 12, 6, 10, &H2B, 6, 1, 4, 1, &H82, &H37, 2, 2, 10}
        Return Der(&HA1, Der(&H30, mechs.Concat(Der(&HA2, Der(4, DirectCast(w.BaseStream, MemoryStream).ToArray())))))
    End Function

    ' A DER element; each one here is shorter than 128 bytes.
    Function Der(tag As Byte, body As IEnumerable(Of Byte)) As Byte()
        Return New Byte() {tag, CByte(body.Count())}.Concat(body).ToArray()
    End Function

    Sub Done(w As BinaryWriter, token As Byte, status As Integer, command As Integer, count As Long)
        w.Write(token)
        w.Write(CShort(status))
        w.Write(CShort(command))
        w.Write(count)
    End Sub

    ' An ERROR token of severity 16, then the DONE that ends the request with its error bit.
    Sub Fail(w As BinaryWriter, doneToken As Byte, number As Integer, message As String)
        w.Write(CByte(&HAA))
        w.Write(CShort(14 + message.Length * 2))
        w.Write(number)
        w.Write(New Byte() {1, 16})
        w.Write(CShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        w.Write(New Byte(5) {})
        Done(w, doneToken, 2, 0, 0)
    End Sub

    Sub Batch(w As BinaryWriter, db As String, sql As String)
        Dim create = Regex.Match(sql, "^\s*CREATE\s+PROC\w*\s+(\w+).*?\bAS\b(.*)$", Opts)
        Dim drop = Regex.Match(sql, "^\s*DROP\s+PROC\w*\s+(\w+)", Opts)
        Dim name = If(create.Success, create, drop).Groups(1).Value
        Try
            If create.Success AndAlso Procs.ContainsKey(db & "." & name) Then
                Fail(w, &HFD, 2714, "There is already an object named '" & name & "' in the database.")
                Return
            ElseIf create.Success Then
                ' Until it is called, a procedure is only its body text. Nothing in it is parsed
                ' when it is created, so unlike in SQL Server a syntax error shows up only when
                ' the procedure runs.
                Procs(db & "." & name) = create.Groups(2).Value
            ElseIf drop.Success AndAlso Not Procs.Remove(db & "." & name) Then
                Fail(w, &HFD, 3701, "Cannot drop the procedure '" & name & "', because it does not exist or you do not have permission.")
                Return
            ElseIf Not drop.Success Then
                Run(w, db, sql, New Dictionary(Of String, Object), Nothing, &HFD)
            End If
            Done(w, &HFD, 0, 0, 0)
        Catch ex As SqliteException
            ' Every SQLite failure comes back as error 50000 with SQLite's own message, whereas
            ' SQL Server gives each error its own number and text.
            Fail(w, &HFD, 50000, ex.Message)
        End Try
    End Sub

    Sub Rpc(w As BinaryWriter, db As String, p As Byte())
        Dim i = BitConverter.ToInt32(p, 0), n As Integer = BitConverter.ToUInt16(p, i)
        Dim name = Encoding.Unicode.GetString(p, i + 2, n * 2), body As String = Nothing
        Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim kinds As New Dictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase)
        Dim outputs As New List(Of String)
        i += 4 + n * 2 ' past the name and the option flags
        While i < p.Length ' each parameter: name, status, type, value; the programs send only (n)varchar values
            Dim param = Encoding.Unicode.GetString(p, i + 1, p(i) * 2)
            i += 1 + p(i) * 2
            If (p(i) And 1) = 1 Then outputs.Add(param)
            Dim type = p(i + 1)
            vars(param) = DBNull.Value
            kinds(param) = If(type = &H26 OrElse type = &H6E, type, CByte(&HE7))
            If type = &HA7 OrElse type = &HE7 Then ' max length, collation, length, text
                n = BitConverter.ToUInt16(p, i + 9)
                If n <> &HFFFF Then vars(param) = If(type = &HE7, Encoding.Unicode, Encoding.UTF8).GetString(p, i + 11, n) Else n = 0
                i += 11 + n
            Else ' intn, moneyn: max length, length, value
                i += 4 + p(i + 3)
            End If
        End While
        If Not Procs.TryGetValue(db & "." & name, body) Then Fail(w, &HFE, 2812, "Could not find stored procedure '" & name & "'.") : Return
        Try
            Dim status = Run(w, db, body, vars, kinds, &HFF)
            w.Write(CByte(&H79))
            w.Write(status)
            For Each param In outputs
                w.Write(CByte(&HAC))
                w.Write(CShort(vars.Keys.ToList().IndexOf(param)))
                w.Write(CByte(param.Length))
                w.Write(Encoding.Unicode.GetBytes(param))
                w.Write(CByte(1))
                Column(w, kinds(param))
                Value(w, kinds(param), vars(param))
            Next
            Done(w, &HFE, 0, 0, 0)
        Catch ex As SqliteException
            Fail(w, &HFE, 50000, ex.Message)
        End Try
    End Sub

    ' Runs each statement of a batch or procedure body in SQLite; returns the RETURN value.
    Function Run(w As BinaryWriter, db As String, sql As String, vars As Dictionary(Of String, Object), kinds As Dictionary(Of String, Byte), doneToken As Byte) As Integer
        Dim count = 0
        ' Statements are split only before SELECT, UPDATE, DELETE and RETURN and run as SQLite
        ' SQL. Only TOP, DELETE without FROM and RETURN @@ROWCOUNT get T-SQL handling; the rest is
        ' not translated.
        For Each statement In Regex.Split(sql, "(?=\b(?:SELECT|UPDATE|DELETE|RETURN)\b)", Opts).Where(Function(x) x.Trim() <> "")
            If Regex.IsMatch(statement, "^\s*RETURN\s+@@ROWCOUNT\s*$", Opts) Then Return count
            ' SELECT @var = column, ...: each variable takes the last row's value
            Dim targets = If(Regex.IsMatch(statement, "^\s*SELECT\s+@", Opts), Regex.Matches(statement, "(@\w+)\s*=").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray(), {})
            If targets.Length > 0 Then statement = Regex.Replace(statement, "@\w+\s*=\s*", "")
            statement = Regex.Replace(statement, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", Opts)
            statement = Regex.Replace(statement, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", Opts)
            Dim command As New SqliteCommand(statement, Dbs(db))
            For Each v In vars.Where(Function(x) statement.IndexOf(x.Key, StringComparison.OrdinalIgnoreCase) >= 0)
                command.Parameters.AddWithValue(v.Key, v.Value)
            Next
            Using r = command.ExecuteReader()
                Dim columns = Enumerable.Range(0, r.FieldCount).Select(Function(c) Kind(r.GetDataTypeName(c))).ToArray()
                count = If(columns.Length = 0, r.RecordsAffected, 0)
                If columns.Length > 0 AndAlso targets.Length = 0 Then
                    w.Write(CByte(&H81))
                    w.Write(CShort(columns.Length))
                    For c = 0 To columns.Length - 1
                        Column(w, columns(c))
                        w.Write(CByte(r.GetName(c).Length))
                        w.Write(Encoding.Unicode.GetBytes(r.GetName(c)))
                    Next
                End If
                While r.Read()
                    count += 1
                    If targets.Length = 0 Then w.Write(CByte(&HD1))
                    For c = 0 To columns.Length - 1
                        If targets.Length = 0 Then Value(w, columns(c), r.GetValue(c)) Else vars(targets(c)) = r.GetValue(c) : kinds(targets(c)) = columns(c)
                    Next
                End While
                Done(w, doneToken, &H11, If(columns.Length > 0, &HC1, &HC5), count)
            End Using
        Next
        Return 0
    End Function

    ' The TDS type of a declared column type: intn, moneyn or nvarchar.
    Function Kind(declared As String) As Byte
        declared = declared.ToLower()
        ' Any type other than int or money goes out as nvarchar, whereas SQL Server sends each
        ' column with its own type, such as datetime or decimal.
        Return If(declared.StartsWith("int"), &H26, If(declared = "money", &H6E, &HE7))
    End Function

    ' User type, flags (nullable), type info.
    Sub Column(w As BinaryWriter, kind As Byte)
        w.Write(0)
        w.Write(CShort(1))
        w.Write(kind)
        If kind = &HE7 Then w.Write(New Byte() {&H40, &H1F, 9, 4, &HD0, 0, &H34}) Else w.Write(CByte(If(kind = &H26, 4, 8)))
    End Sub

    Sub Value(w As BinaryWriter, kind As Byte, v As Object)
        If kind = &HE7 Then
            If IsDBNull(v) Then w.Write(&HFFFFUS) : Return
            Dim text = Encoding.Unicode.GetBytes(v.ToString())
            w.Write(CUShort(text.Length))
            w.Write(text)
        ElseIf IsDBNull(v) Then
            w.Write(CByte(0))
        ElseIf kind = &H26 Then
            w.Write(CByte(4))
            w.Write(Convert.ToInt32(v))
        Else
            Dim money = CLng(Convert.ToDecimal(v) * 10000)
            w.Write(CByte(8))
            w.Write(CInt(money >> 32))
            w.Write(CUInt(money And &HFFFFFFFFL))
        End If
    End Sub
End Module
