' Stand-in for the ELDATEC SMS gateway that GARNOLIX.SMS calls (hosts smsmaster*.smsgateway.example and
' www.smsgateway.example), written from the client in 001_GARNOLIX/src/SMS.dll.vb.
' It is reached as an HTTP proxy: SMS.ProxyAddress = "http://127.0.0.1:<port>", or defaultProxy in
' web.config. Plain requests come in proxy form ("POST http://host/ HTTP/1.1"); https comes as
' "CONNECT host:443", answered 200 and then served over TLS with gateway.pfx (setup.sh makes the machine
' trust gateway.crt).
'   mono SmsGateway.exe <port> <settings file>
' Settings file, one entry a line:
'   ACCOUNT <user> <password> <credits> [<daily limit>]
'   REPLY <number> <text>      each message sent to <number> (as sent, e.g. +61412345678) is answered
'                              once (per message ID) with <text>
' Rules: every message row costs one credit (540 when the account has too few, 520 when the rows sent
' today would pass the daily limit; nothing of that batch is kept). A row with report flag 1 queues the
' delivery report "<id> 2 <delay>" (delivered). CHECKREPLY2.0 answers "150 OK" and every queued line of
' the user (replies "<id> <number> <delay> <text>"), or "100 OK" when there is none; CONFIRM_RECEIVED
' drops the lines already handed out. Login, NEWPASSWORD= and MESSAGES2.0 answer "120 OK <n> credits";
' REPORT answers "100 OK"; a wrong user or password 510. Accounts and queues live in memory; each
' accepted row is appended to sent.txt beside the settings file as "<user> <request no> <row>".

Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Module SmsGateway

    Class Account
        Public Password As String, Credits As Long, Daily As Long, Queue As New List(Of String), Given As Integer
    End Class

    Dim Accounts As New Dictionary(Of String, Account)
    Dim Replies As New Dictionary(Of String, String)
    Dim SentToday As New Dictionary(Of String, Long)
    Dim SentLog As String, Requests As Long
    Dim Cert As X509Certificate2

    Sub Main(args As String())
        For Each l As String In File.ReadAllLines(args(1))
            Dim f() As String = l.Split(" "c)
            If f(0) = "ACCOUNT" Then
                Accounts(f(1)) = New Account With {.Password = f(2), .Credits = CLng(f(3)), .Daily = If(f.Length > 4, CLng(f(4)), 0)}
            ElseIf f(0) = "REPLY" Then
                Replies(f(1)) = l.Split(New Char() {" "c}, 3)(2)
            End If
        Next
        SentLog = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(args(1))), "sent.txt")
        Dim ms As New MemoryStream
        GetType(SmsGateway).Assembly.GetManifestResourceStream("gateway.pfx").CopyTo(ms)
        Cert = New X509Certificate2(ms.ToArray(), "standin")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SmsGateway listening on 127.0.0.1:" & args(0))
        Do
            Dim c As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(c))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' One request a connection, then close.
    Sub Serve(c As TcpClient)
        Try
            Dim s As Stream = c.GetStream()
            Dim head As List(Of String) = ReadHead(s)
            If head(0).StartsWith("CONNECT ") Then
                Send(s, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Dim ssl As New SslStream(s)
                ssl.AuthenticateAsServer(Cert)
                s = ssl
                head = ReadHead(s)
            End If
            Dim target As String = head(0).Split(" "c)(1), length As Integer = 0
            If target.StartsWith("http://") Then target = target.Substring(target.IndexOf("/"c, 7))
            For Each h As String In head
                If h.ToLower().StartsWith("content-length:") Then length = CInt(h.Substring(15).Trim())
                If h.ToLower() = "expect: 100-continue" Then Send(s, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            Next
            Dim body(length - 1) As Byte, n As Integer = 0
            Do While n < length
                n += s.Read(body, n, length - n)
            Loop
            Dim answer As String
            If head(0).StartsWith("GET ") And target.StartsWith("/data/testonly.txt") Then
                answer = "a1b2c3d4e5f6g7h8i9j0" & vbCrLf & "test file" & vbCrLf
            Else
                answer = "<HTML><BODY>" & Command(Encoding.UTF8.GetString(body)) & "</BODY></HTML>"
            End If
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(answer)
            Send(s, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/html; charset=utf-8" & vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            s.Write(bytes, 0, bytes.Length)
            s.Flush()
        Catch ex As Exception
            Console.WriteLine("SmsGateway: " & ex.Message)
        Finally
            c.Close()
        End Try
    End Sub

    ' The text between <BODY> and </BODY> for one POST body.
    Function Command(body As String) As String
        Dim l() As String = body.Split(New String() {vbCrLf}, StringSplitOptions.None)
        If l.Length < 5 OrElse l(0) <> "eldatec" OrElse Not l(1).StartsWith("USER=") OrElse Not l(2).StartsWith("PASSWORD=") Then Return "500 Bad request"
        Dim user As String = l(1).Substring(5).TrimEnd("#"c), a As Account = Nothing
        SyncLock Accounts
            If Not Accounts.TryGetValue(user, a) OrElse a.Password <> l(2).Substring(9) Then Return "510 Wrong user or password"
            Dim i As Integer = 3
            Do While l(i).StartsWith("EMAIL=") Or l(i).StartsWith("VER=")
                i += 1
            Loop
            If l(i).StartsWith("NEWPASSWORD=") Then
                a.Password = l(i).Substring(12)
            ElseIf l(i) = "MESSAGES2.0" Then
                Dim rows As New List(Of String)
                Do While l(i + 1 + rows.Count) <> "."
                    rows.Add(l(i + 1 + rows.Count))
                Loop
                Dim key As String = user & " " & Today.ToString("yyyyMMdd"), done As Long = 0
                SentToday.TryGetValue(key, done)
                If a.Credits < rows.Count Then Return "540 Insufficient credit"
                If a.Daily > 0 And done + rows.Count > a.Daily Then Return "520 Insufficient daily credit"
                SentToday(key) = done + rows.Count
                a.Credits -= rows.Count
                Requests += 1
                For Each r As String In rows
                    File.AppendAllText(SentLog, user & " " & Requests & " " & r & vbLf)
                    Dim f() As String = r.Split(New Char() {" "c}, 6), text As String = Nothing
                    If f(4) = "1" Then a.Queue.Add(f(0) & " 2 " & f(2))
                    Dim reply As String = f(0) & " " & f(1) & " " & f(2) & " "
                    If Replies.TryGetValue(f(1), text) AndAlso Not a.Queue.Exists(Function(q) q.StartsWith(reply)) Then a.Queue.Add(reply & text)
                Next
            ElseIf l(i) = "CHECKREPLY2.0" Then
                a.Given = a.Queue.Count
                If a.Given = 0 Then Return "100 OK"
                Return "150 OK" & vbCrLf & String.Join(vbCrLf, a.Queue) & vbCrLf
            ElseIf l(i) = "CONFIRM_RECEIVED" Then
                a.Queue.RemoveRange(0, a.Given)
                a.Given = 0
                Return "100 OK"
            ElseIf l(i) = "REPORT" Then
                Return "100 OK"
            ElseIf l(i) <> "MESSAGES" Then
                Return "500 Unknown command"
            End If
            Return "120 OK " & a.Credits & " credits"
        End SyncLock
    End Function

    Function ReadHead(s As Stream) As List(Of String)
        Dim head As New List(Of String), line As New StringBuilder, b As Integer
        Do
            b = s.ReadByte()
            If b < 0 Then Throw New IOException("connection closed")
            If b = 10 Then
                If line.Length = 0 Then Return head
                head.Add(line.ToString())
                line.Clear()
            ElseIf b <> 13 Then
                line.Append(ChrW(b))
            End If
        Loop
    End Function

    Sub Send(s As Stream, text As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
        s.Write(bytes, 0, bytes.Length)
        s.Flush()
    End Sub

End Module
