' Stand-in for Microsoft SQL Server: a TDS 7.4 listener that System.Data.SqlClient can log in to with a SQL
' login (no encryption: PRELOGIN answers that encryption is not supported) and that runs the one batch the
' product sends, "Select * From master.dbo.sysdatabases", answering one row (name, dbid) per database: the
' system databases and one per file <Name>.xpodb in the folder named by SYNCRONIZER_DATA_DIR (the XPO
' stand-in keeps its databases there). Logins come from the logins file, read at each login; a wrong password
' gets error 18456, an unknown initial catalog 4060, Windows (integrated) logins 18452 as without a domain,
' and any other batch an error.
' Usage: mono SqlServerStandIn.exe <listen port> <logins file> <pid file>   (listens on 127.0.0.1)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Module Server

    Private ReadOnly SystemDatabases As String() = {"master", "tempdb", "model", "msdb"}
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS
    Private Const ServerName As String = "SQLSTANDIN"
    Private Const PacketSize As Integer = 4096
    Private LoginsFile As String
    Private NextSpid As Integer = 51

    Sub Main(args As String())
        LoginsFile = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        File.WriteAllText(args(2), Process.GetCurrentProcess().Id.ToString())
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim spid As Integer = Interlocked.Increment(NextSpid)
            Dim t As New Thread(Sub() Serve(client, spid))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient, spid As Integer)
        Try
            Using client
                Dim s As NetworkStream = client.GetStream()
                Dim loggedIn As Boolean = False
                Do
                    Dim type As Byte
                    Dim msg As Byte() = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    Dim reply As New MemoryStream()
                    Select Case type
                        Case &H12 : PreLogin(reply)
                        Case &H10 : loggedIn = Login(msg, reply)
                        Case &H1
                            If loggedIn Then Batch(msg, reply) Else [Error](reply, 18456, 1, 14, "Login failed.")
                        Case &H6 : Done(reply, &H20, 0, 0)                          ' attention: DONE_ATTN
                        Case Else : [Error](reply, 50000, 1, 16, "The SQL Server stand-in does not take TDS message type " & type & ".")
                    End Select
                    Send(s, reply.ToArray(), spid)
                    If type = &H10 AndAlso Not loggedIn Then Exit Do
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        End Try
    End Sub

    ' A whole message: the data of its packets up to the one marked end-of-message; Nothing at end of stream.
    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim data As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(s, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3)
            Dim body As Byte() = ReadExactly(s, length - 8)
            If body Is Nothing Then Return Nothing
            data.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return data.ToArray()
        Loop
    End Function

    Private Function ReadExactly(s As Stream, count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Read(buf, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function

    ' Sends a tabular-result message (type 4) in packets of at most PacketSize bytes.
    Private Sub Send(s As Stream, data As Byte(), spid As Integer)
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim n As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4 : packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
            packet(4) = CByte(spid >> 8) : packet(5) = CByte(spid And &HFF)
            packet(6) = CByte(id And &HFF)
            Array.Copy(data, offset, packet, 8, n)
            s.Write(packet, 0, packet.Length)
            offset += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    ' PRELOGIN answer: version 14.0.4000, encryption not supported, instance accepted, no MARS.
    Private Sub PreLogin(reply As MemoryStream)
        Dim options As Byte()() = {New Byte() {14, 0, &HF, &HA0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim offset As Integer = tokens.Length * 5 + 1
        For i As Integer = 0 To tokens.Length - 1
            reply.WriteByte(tokens(i))
            reply.WriteByte(CByte(offset >> 8)) : reply.WriteByte(CByte(offset And &HFF))
            reply.WriteByte(0) : reply.WriteByte(CByte(options(i).Length))
            offset += options(i).Length
        Next
        reply.WriteByte(&HFF)
        For Each o As Byte() In options
            reply.Write(o, 0, o.Length)
        Next
    End Sub

    ' LOGIN7: checks the login against the logins file and the initial catalog against the databases held.
    Private Function Login(msg As Byte(), reply As MemoryStream) As Boolean
        Dim user As String = LoginString(msg, 40, False)
        Dim password As String = LoginString(msg, 44, True)
        Dim database As String = LoginString(msg, 68, False)
        If (msg(25) And &H80) <> 0 Then                                   ' OptionFlags2: fIntSecurity
            [Error](reply, 18452, 1, 14, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.")
            Done(reply, 2, 0, 0)
            Return False
        End If
        Dim logins As Dictionary(Of String, String) = ReadLogins()
        If Not logins.ContainsKey(user) OrElse logins(user) <> password Then
            Console.WriteLine("login refused: " & user)
            [Error](reply, 18456, 1, 14, "Login failed for user '" & user & "'.")
            Done(reply, 2, 0, 0)
            Return False
        End If
        If database = "" Then database = "master"
        Dim known As String = Array.Find(Databases(), Function(d) String.Equals(d, database, StringComparison.OrdinalIgnoreCase))
        If known Is Nothing Then
            [Error](reply, 4060, 1, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            [Error](reply, 18456, 1, 14, "Login failed for user '" & user & "'.")
            Done(reply, 2, 0, 0)
            Return False
        End If
        Console.WriteLine("login: " & user & ", database " & known)
        EnvChange(reply, 1, UnicodeString(known, 1), UnicodeString("master", 1))
        EnvChange(reply, 7, Prefixed(Collation), New Byte() {0})
        EnvChange(reply, 2, UnicodeString("us_english", 1), UnicodeString("", 1))
        Dim ack As New MemoryStream()
        ack.WriteByte(1)                                                  ' interface: T-SQL
        ack.Write(New Byte() {&H74, 0, 0, 4}, 0, 4)                       ' TDS 7.4
        Dim prog As Byte() = UnicodeString("Microsoft SQL Server", 1)
        ack.Write(prog, 0, prog.Length)
        ack.Write(New Byte() {14, 0, &HF, &HA0}, 0, 4)
        Token(reply, &HAD, ack.ToArray())
        Done(reply, 0, 0, 0)
        Return True
    End Function

    ' A string of the LOGIN7 record whose offset and character count are at pos; the password is unscrambled.
    Private Function LoginString(msg As Byte(), pos As Integer, scrambled As Boolean) As String
        Dim offset As Integer = msg(pos) + msg(pos + 1) * 256
        Dim count As Integer = (msg(pos + 2) + msg(pos + 3) * 256) * 2
        Dim bytes(count - 1) As Byte
        Array.Copy(msg, offset, bytes, 0, count)
        If scrambled Then
            For i As Integer = 0 To count - 1
                Dim b As Integer = bytes(i) Xor &HA5
                bytes(i) = CByte(((b And &HF) << 4) Or (b >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    Private Function ReadLogins() As Dictionary(Of String, String)
        Dim logins As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line As String In File.ReadAllLines(LoginsFile)
            Dim m As Match = Regex.Match(line, "^\s*([^#\s]\S*)\s+(.*?)\s*$")
            If m.Success Then logins(m.Groups(1).Value) = m.Groups(2).Value
        Next
        Return logins
    End Function

    ' The databases held: the system ones, then one per <Name>.xpodb file in SYNCRONIZER_DATA_DIR.
    Private Function Databases() As String()
        Dim names As New List(Of String)(SystemDatabases)
        Dim dir As String = Environment.GetEnvironmentVariable("SYNCRONIZER_DATA_DIR")
        If Not String.IsNullOrEmpty(dir) AndAlso Directory.Exists(dir) Then
            Dim files As New List(Of String)
            For Each f As String In Directory.GetFiles(dir, "*.xpodb")
                files.Add(Path.GetFileNameWithoutExtension(f))
            Next
            files.Sort(StringComparer.OrdinalIgnoreCase)
            names.AddRange(files)
        End If
        Return names.ToArray()
    End Function

    ' SQL batch: the data after ALL_HEADERS is the text in UTF-16.
    Private Sub Batch(msg As Byte(), reply As MemoryStream)
        Dim headers As Integer = BitConverter.ToInt32(msg, 0)
        Dim sql As String = Encoding.Unicode.GetString(msg, headers, msg.Length - headers)
        Dim normal As String = Regex.Replace(sql, "\s+", " ").Trim().TrimEnd(";"c).Trim()
        Console.WriteLine("batch: " & sql)
        If Not String.Equals(normal, "Select * From master.dbo.sysdatabases", StringComparison.OrdinalIgnoreCase) Then
            [Error](reply, 50000, 1, 16, "The SQL Server stand-in runs only ""Select * From master.dbo.sysdatabases"", not: " & sql)
            Done(reply, 2, 0, 0)
            Return
        End If
        Dim names As String() = Databases()
        Dim meta As New MemoryStream()
        meta.Write(BitConverter.GetBytes(CShort(2)), 0, 2)
        meta.Write(New Byte() {0, 0, 0, 0, 0, 0, &HE7, 0, 1}, 0, 9)       ' name: nvarchar(128)
        meta.Write(Collation, 0, Collation.Length)
        Dim col As Byte() = UnicodeString("name", 1)
        meta.Write(col, 0, col.Length)
        meta.Write(New Byte() {0, 0, 0, 0, 0, 0, &H34}, 0, 7)             ' dbid: smallint
        col = UnicodeString("dbid", 1)
        meta.Write(col, 0, col.Length)
        reply.WriteByte(&H81)
        meta.WriteTo(reply)
        For i As Integer = 0 To names.Length - 1
            reply.WriteByte(&HD1)
            Dim name As Byte() = UnicodeString(names(i), 2)
            reply.Write(name, 0, name.Length)
            reply.Write(BitConverter.GetBytes(CShort(i + 1)), 0, 2)
        Next
        Done(reply, &H10, &HC1, names.Length)                             ' DONE_COUNT, SELECT
    End Sub

    ' UTF-16 text after its length in characters (B_VARCHAR, 1 byte) or in bytes (2 bytes, as a row value).
    Private Function UnicodeString(text As String, lengthBytes As Integer) As Byte()
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(text)
        Dim length As Integer = If(lengthBytes = 1, text.Length, bytes.Length)
        Dim result(bytes.Length + lengthBytes - 1) As Byte
        result(0) = CByte(length And &HFF)
        If lengthBytes = 2 Then result(1) = CByte(length >> 8)
        bytes.CopyTo(result, lengthBytes)
        Return result
    End Function

    Private Function Prefixed(bytes As Byte()) As Byte()
        Dim result(bytes.Length) As Byte
        result(0) = CByte(bytes.Length)
        bytes.CopyTo(result, 1)
        Return result
    End Function

    Private Sub Token(reply As MemoryStream, type As Byte, data As Byte())
        reply.WriteByte(type)
        reply.Write(BitConverter.GetBytes(CUShort(data.Length)), 0, 2)
        reply.Write(data, 0, data.Length)
    End Sub

    Private Sub EnvChange(reply As MemoryStream, type As Byte, newValue As Byte(), oldValue As Byte())
        Dim data As New MemoryStream()
        data.WriteByte(type)
        data.Write(newValue, 0, newValue.Length)
        data.Write(oldValue, 0, oldValue.Length)
        Token(reply, &HE3, data.ToArray())
    End Sub

    Private Sub [Error](reply As MemoryStream, number As Integer, state As Byte, severity As Byte, text As String)
        Dim data As New MemoryStream()
        data.Write(BitConverter.GetBytes(number), 0, 4)
        data.WriteByte(state) : data.WriteByte(severity)
        Dim t As Byte() = UnicodeString(text, 2)
        t(0) = CByte(text.Length And &HFF) : t(1) = CByte(text.Length >> 8)   ' US_VARCHAR counts characters
        data.Write(t, 0, t.Length)
        Dim server As Byte() = UnicodeString(ServerName, 1)
        data.Write(server, 0, server.Length)
        data.WriteByte(0)                                                 ' no procedure
        data.Write(BitConverter.GetBytes(1), 0, 4)                        ' line number
        Token(reply, &HAA, data.ToArray())
        Console.WriteLine("error " & number & ": " & text)
    End Sub

    Private Sub Done(reply As MemoryStream, status As Integer, command As Integer, rows As Long)
        reply.WriteByte(&HFD)
        reply.Write(BitConverter.GetBytes(CUShort(status)), 0, 2)
        reply.Write(BitConverter.GetBytes(CUShort(command)), 0, 2)
        reply.Write(BitConverter.GetBytes(rows), 0, 8)
    End Sub

End Module
