Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GARNOLIX
Imports Xunit

' Starts the SMS gateway stand-in (stubs/SmsGateway) on a free loopback port with its own folder.
Public Class GatewayFixture
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder per fixture keeps the settings file and sent.txt of one run apart from any
    ''' other run.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "smsgw-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Proxy As String
    Private ReadOnly Gateway As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim settings As String = Path.Combine(Folder, "settings.txt")
        ' Every test in GatewayTests uses its own account, so the one gateway shared by the whole
        ' class never mixes credits or sent rows between tests. The "daily" account has an extra
        ' fifth value, and the tests expect its send of two messages to fail on the daily credit.
        ' The REPLY line supplies the answer text for +61400000001.
        File.WriteAllLines(settings, {"ACCOUNT connect secret 50", "ACCOUNT owner old 10", "ACCOUNT sender secret 100",
            "ACCOUNT splitter secret 100", "ACCOUNT poor secret 1", "ACCOUNT daily secret 100 1", "ACCOUNT replies secret 100",
            "ACCOUNT confirmer secret 100", "REPLY +61400000001 Yes please"})
        ' Binding to port 0 makes the system choose a free port. The listener is then stopped so
        ' the gateway can bind that same port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SmsGateway.exe")
        ' The gateway runs under mono, with the port and the settings path as its arguments. Its
        ' output is redirected so readiness can be read from it.
        Gateway = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port & " """ & settings & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading the first output line blocks until the gateway writes it, so no test talks to
        ' the proxy before that.
        Gateway.StandardOutput.ReadLine()
        Proxy = "http://127.0.0.1:" & port
    End Sub

    ' Rows the gateway accepted for a user: request number, ID, number, delay, validity, report, text.
    Public Function Sent(user As String) As String()()
        ' Each row of sent.txt begins with the user and a space. Splitting into at most eight
        ' fields keeps the spaces inside the message text, and Skip(1) drops the user. That leaves
        ' seven fields, indexed 0 to 6, with the text at index 6.
        Return File.ReadAllLines(Path.Combine(Folder, "sent.txt")).Where(Function(r) r.StartsWith(user & " ")) _
            .Select(Function(r) r.Split(New Char() {" "c}, 8).Skip(1).ToArray()).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed before its folder is deleted, so sent.txt is no longer held by the
        ' gateway.
        Gateway.Kill()
        Directory.Delete(Folder, True)
    End Sub
End Class

' The library's jobs against the gateway stand-in, reached through ProxyAddress (https via CONNECT by default).
Public Class GatewayTests
    Implements IClassFixture(Of GatewayFixture)

    Private ReadOnly fx As GatewayFixture

    Public Sub New(fixture As GatewayFixture)
        fx = fixture
    End Sub

    Private Function NewSms() As SMS
        Return New SMS With {.ProxyAddress = fx.Proxy, .TimeOut = 10}
    End Function

    Private Function Connect(user As String, password As String) As SMS
        Dim sms As SMS = NewSms()
        ' SMSConnect returning 0 is taken as success throughout these tests.
        Assert.Equal(0L, sms.SMSConnect(user, password))
        Return sms
    End Function

    ' The 60-second rule is kept per OS user with SaveSetting; start each check from an old time.
    Private Sub AllowCheck()
        SaveSetting("ELDATEC", "Temp", "LastCheckTime", "2000-01-01 00:00:00")
    End Sub

    <Fact>
    Public Sub ConnectShowsCredits()
        Dim sms As SMS = Connect("connect", "secret")
        Assert.Equal(50L, sms.PrepaidCreditsLeft)
        Assert.Throws(Of WrongUserPassException)(Function() NewSms().SMSConnect("connect", "wrong"))
        ' An empty password gets the same WrongUserPassException as a wrong one.
        Assert.Throws(Of WrongUserPassException)(Function() NewSms().SMSConnect("connect", ""))
    End Sub

    <Fact>
    Public Sub ChangePasswordTakesEffect()
        Dim sms As SMS = Connect("owner", "old")
        ' A blank new password is refused before any change is made.
        Assert.Throws(Of InvalidNewPasswordException)(Function() sms.ChangePassword(" "))
        Assert.Equal(0L, sms.ChangePassword("new"))
        ' Changing the password leaves the 10 credits from the settings untouched.
        Assert.Equal(10L, sms.PrepaidCreditsLeft)
        Assert.Throws(Of WrongUserPassException)(Function() NewSms().SMSConnect("owner", "old"))
        Connect("owner", "new")
    End Sub

    <Fact>
    Public Sub MessagesGoOutInBatchesOverPlainHttp()
        Dim sms As SMS = NewSms()
        ' With SecureTransfer off, requests go as plain http instead of https through CONNECT.
        sms.SecureTransfer = False
        sms.SMSConnect("sender", "secret")
        ' With BatchSize 2, the five messages go out as 2 + 2 + 1, which gives the three distinct
        ' request numbers checked below.
        sms.BatchSize = 2
        ' AddMessage takes the number and text from these properties, and the spaced number is
        ' stored made international.
        sms.RecipientNumber = "0412 345 678"
        sms.MessageText = "first"
        sms.AddMessage()
        For i As Integer = 2 To 5
            ' The third argument is the delay and the sixth asks for a report. Row 4 therefore
            ' reads delay 10 and report 1, beside the default validity of 168.
            sms.AddMessageEx("0412345678", "message " & i, 10, , , True)
        Next
        Assert.Equal(0L, sms.SendMessages())
        Assert.Equal(0, sms.Messages.Count)
        Dim rows As String()() = fx.Sent("sender")
        Assert.Equal(5, rows.Length)
        Assert.Equal(3, rows.Select(Function(r) r(0)).Distinct().Count())
        Assert.Equal("+61412345678 0 168 0 first", String.Join(" ", rows(0).Skip(2)))
        Assert.Equal("+61412345678 10 168 1 message 5", String.Join(" ", rows(4).Skip(2)))
        ' 100 credits less one for each of the five messages leaves 95.
        Assert.Equal(95L, sms.PrepaidCreditsLeft)
        ' BatchSize 0: one message a request, each taken out of the buffer once sent.
        sms.BatchSize = 0
        sms.AddMessageEx("0412345678", "six")
        sms.AddMessageEx("0412345678", "seven")
        Assert.Equal(0L, sms.SendMessages())
        Assert.Equal(0, sms.Messages.Count)
        Assert.Equal({"six", "seven"}, fx.Sent("sender").Skip(5).Select(Function(r) r(6)))
    End Sub

    <Fact>
    Public Sub LongTextReachesGatewayInParts()
        Dim sms As SMS = Connect("splitter", "secret")
        sms.AutoSplit = True
        ' Sixty "wordy" words joined by spaces make 359 characters, which the library sends as
        ' three parts. The parts share one ID, carry delays 0, 30 and 60, and are marked
        ' "...(1/3)", "(2/3)" and "(3/3)".
        sms.AddMessageEx("0412345678", String.Join(" ", Enumerable.Repeat("wordy", 60)))
        sms.AddMessageEx("0412345678", "Hello" & vbCrLf & "world")
        sms.SendMessages()
        Dim rows As String()() = fx.Sent("splitter")
        Assert.Equal(4, rows.Length)
        Assert.Equal(1, rows.Take(3).Select(Function(r) r(1)).Distinct().Count())
        Assert.Equal({"0", "30", "60"}, rows.Take(3).Select(Function(r) r(3)))
        Assert.EndsWith("...(1/3)", rows(0)(6))
        Assert.StartsWith("(2/3)", rows(1)(6))
        Assert.StartsWith("(3/3)", rows(2)(6))
        ' VB strings have no escapes, so this is the literal text \r\n. The line break is stored
        ' written out in the one-line row.
        Assert.Equal("Hello\r\nworld", rows(3)(6))
    End Sub

    <Fact>
    Public Sub SendWithoutCreditKeepsMessages()
        Dim sms As SMS = Connect("poor", "secret")
        sms.AddMessageEx("0412345678", "one")
        sms.AddMessageEx("0412345678", "two")
        Assert.Throws(Of InsufficientCreditException)(Function() sms.SendMessages())
        ' The "poor" account has 1 credit for 2 messages, so the send fails and both messages stay
        ' in the buffer.
        Assert.Equal(2, sms.Messages.Count)
        sms = Connect("daily", "secret")
        sms.AddMessageEx("0412345678", "one")
        sms.AddMessageEx("0412345678", "two")
        Assert.Throws(Of InsufficientDailyCreditException)(Function() sms.SendMessages())
    End Sub

    <Fact>
    Public Sub RepliesAndReportsComeFromWhatWasSent()
        Dim sms As SMS = Connect("replies", "secret")
        sms.AddMessageEx("0400000001", "Coming tonight?", , , , True)
        sms.AddMessageEx("0400000002", "No answer expected", 5, , , True)
        sms.SendMessages()
        Dim ids As String() = fx.Sent("replies").Select(Function(r) r(1)).ToArray()
        AllowCheck()
        Assert.Equal(0L, sms.CheckReply())
        Assert.True(sms.ReplyFound)
        ' Three entries come back: the configured answer from +61400000001, and a delivery report
        ' for each of the two messages sent with a report.
        Assert.Equal(3, sms.Replies.Count)
        Dim answer As Reply = sms.Replies.Cast(Of Reply).Single(Function(r) r.ReportStatus = Reply.MessageStatus.rptNone)
        Assert.Equal("+61400000001", answer.PhoneNumber)
        Assert.Equal("Yes please", answer.MessageText)
        ' The answer is tied to the ID of the first message sent, the one to that number.
        Assert.Equal(CLng(ids(0)), answer.MessageId)
        Dim reports = sms.Replies.Cast(Of Reply).Where(Function(r) r.ReportStatus = Reply.MessageStatus.rptDelivered).ToArray()
        Assert.Equal(ids.Select(Function(i) CLng(i)), reports.Select(Function(r) r.MessageId))
        ' The second report carries the delay of 5 given to the second message.
        Assert.Equal(5L, reports(1).Delay)
        ' Checking again without resetting the stored time falls inside the 60-second rule.
        Assert.Throws(Of CheckReplyDeniedException)(Function() sms.CheckReply())
        AllowCheck()
        sms.CheckReply()
        ' With AutoConfirm at its default, replies already fetched are not delivered again. The
        ' next test turns AutoConfirm off and shows the opposite.
        Assert.False(sms.ReplyFound)
    End Sub

    <Fact>
    Public Sub CheckReplyExWritesFileAndConfirmReplyEndsThem()
        Dim sms As SMS = Connect("confirmer", "secret")
        sms.AutoConfirm = False
        sms.ReplyFile = Path.Combine(fx.Folder, "reply.txt")
        sms.AddMessageEx("0400000001", "Hi", , , , True)
        sms.SendMessages()
        Dim id As String = fx.Sent("confirmer")(0)(1)
        AllowCheck()
        Assert.Equal(0L, sms.CheckReplyEx())
        ' Each line holds tab-separated fields: ID, a status code, a further value, number and
        ' text. The delivery report comes first with code 2 and an empty number and text. The
        ' answer follows with code 0.
        Assert.Equal({id & vbTab & "2" & vbTab & "0" & vbTab & vbTab, id & vbTab & "0" & vbTab & "0" & vbTab & "+61400000001" & vbTab & "Yes please"},
            File.ReadAllLines(sms.ReplyFile))
        AllowCheck()
        sms.CheckReply()
        ' With AutoConfirm off, CheckReplyEx left both entries unconfirmed, so CheckReply sees
        ' them again.
        Assert.Equal(2, sms.Replies.Count)
        ' ConfirmReply ends them, so the following check finds nothing.
        Assert.Equal(0L, sms.ConfirmReply())
        AllowCheck()
        sms.CheckReply()
        Assert.False(sms.ReplyFound)
        sms.ReplyFile = ""
        ' An empty ReplyFile is refused by CheckReplyEx.
        Assert.Throws(Of InvalidReplyFileException)(Function() sms.CheckReplyEx())
    End Sub

End Class
