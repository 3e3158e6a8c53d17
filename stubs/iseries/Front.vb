' Stand-in for the IBM i database port 446 that the StarSQL driver reaches: a front that passes the
' PostgreSQL wire protocol between the client (psqlODBC) and the PostgreSQL stand-in unchanged, except
' that in the SQL text it forwards (Query and Parse messages) it quotes DB2-for-i names containing #
' (RVUSR# becomes "RVUSR#"), which PostgreSQL can't parse unquoted. It offers no TLS.
' Usage: mono ISeriesFront.exe <listen address> <listen port> <PostgreSQL port> <pid file>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Module Front

    ' String literals, quoted identifiers and comments are kept; group 1 is a bare name with a #.
    Private ReadOnly HashName As New Regex("'(?:[^']|'')*'|""(?:[^""]|"""")*""|--[^\n]*|(?<![\w$@#])([A-Za-z_$@][\w$@]*#[\w$@#]*)")
    Private ReadOnly Utf8 As New UTF8Encoding(False)
    Private TargetPort As Integer

    Sub Main(args As String())
        TargetPort = CInt(args(2))
        Dim listener As New TcpListener(IPAddress.Parse(args(0)), CInt(args(1)))
        listener.Start()
        File.WriteAllText(args(3), Process.GetCurrentProcess().Id.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Public Function QuoteHashNames(sql As String) As String
        Return HashName.Replace(sql, Function(m) If(m.Groups(1).Success, """" & m.Value.ToUpperInvariant() & """", m.Value))
    End Function

    Private Sub Serve(client As TcpClient)
        Dim server As New TcpClient()
        Try
            server.Connect(IPAddress.Loopback, TargetPort)
            Dim cs As NetworkStream = client.GetStream(), ss As NetworkStream = server.GetStream()
            Dim back As New Thread(Sub()
                                       Try
                                           ss.CopyTo(cs)
                                       Catch
                                       End Try
                                       client.Close()
                                   End Sub)
            back.IsBackground = True
            back.Start()

            ' Start-up phase: messages without a type byte. TLS and GSS encryption requests are refused
            ' here with "N", after which the client sends its start-up message.
            Do
                Dim msg As Byte() = ReadBlock(cs, ReadInt(cs) - 4)
                Dim code As Integer = If(msg.Length >= 4, ToInt(msg, 0), 0)
                If code = 80877103 OrElse code = 80877104 Then
                    cs.WriteByte(AscW("N"c))
                    Continue Do
                End If
                ss.Write(FromInt(msg.Length + 4), 0, 4)
                ss.Write(msg, 0, msg.Length)
                Exit Do
            Loop

            ' Typed messages: type byte, length, body.
            Do
                Dim type As Integer = cs.ReadByte()
                If type < 0 Then Exit Do
                Dim body As Byte() = ReadBlock(cs, ReadInt(cs) - 4)
                If type = AscW("Q"c) Then
                    body = Utf8.GetBytes(QuoteHashNames(Utf8.GetString(body, 0, body.Length - 1)) & ChrW(0))
                ElseIf type = AscW("P"c) Then
                    Dim nameEnd As Integer = Array.IndexOf(body, CByte(0))
                    Dim sqlEnd As Integer = Array.IndexOf(body, CByte(0), nameEnd + 1)
                    Dim sql As String = Utf8.GetString(body, nameEnd + 1, sqlEnd - nameEnd - 1)
                    Dim result As New MemoryStream()
                    result.Write(body, 0, nameEnd + 1)
                    Dim quoted As Byte() = Utf8.GetBytes(QuoteHashNames(sql))
                    result.Write(quoted, 0, quoted.Length)
                    result.Write(body, sqlEnd, body.Length - sqlEnd)
                    body = result.ToArray()
                End If
                ss.WriteByte(CByte(type))
                ss.Write(FromInt(body.Length + 4), 0, 4)
                ss.Write(body, 0, body.Length)
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            server.Close()
            client.Close()
        End Try
    End Sub

    Private Function ReadInt(s As Stream) As Integer
        Return ToInt(ReadBlock(s, 4), 0)
    End Function

    Private Function ReadBlock(s As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = s.Read(buffer, done, count - done)
            If n <= 0 Then Throw New IOException("connection closed")
            done += n
        End While
        Return buffer
    End Function

    Private Function ToInt(b As Byte(), offset As Integer) As Integer
        Return (CInt(b(offset)) << 24) Or (CInt(b(offset + 1)) << 16) Or (CInt(b(offset + 2)) << 8) Or b(offset + 3)
    End Function

    Private Function FromInt(value As Integer) As Byte()
        Return New Byte() {CByte((value >> 24) And 255), CByte((value >> 16) And 255), CByte((value >> 8) And 255), CByte(value And 255)}
    End Function

End Module
