Imports System.IO
Imports System.Net

'SMS class is used accessing ELDATEC SMS Gateway
Public Class SMS

    'variables declarations
    Private Const sOpenBody As String = "<BODY>"    'BODY tag open
    Private Const sCloseBody As String = "</BODY>"  'BODY tag close
    Private Const sDefaultParam As Char = "ÿ"c      'default message text parameter
    Private Const lDefaultParam As Long = -1    'default optional parameter
    Private Const sPOSTMethod As String = "POST"    'http method
    Private Const sGETMethod As String = "GET"  'http method
    Private Const sHostSite As String = "www.smsgateway.example"    'gateway site
    Private Const sTestFile As String = "/data/testonly.txt"    'file for internet accessability test
    Private Const sTestHeader As String = "a1b2c3d4e5f6g7h8i9j0"    'specific test file content header
    Private Const sAustralianPrefix As String = "+61"   'Australian country code
    Private Const sIntlSymbol As String = "+"           'international access prefix
    Private Const sCompCRLF As String = "\r\n"     'replacement to CRLF due to sending protocol
    Private Const sReportFile As String = "fail.rpt"    'report file for fail communication with ELDATEC server
    Private Const sFullDTFormat As String = "yyyy-MM-dd HH:mm:ss"   'date time storage format
    Private Const sLastCheckKey As String = "LastCheckTime" 'last check reply registry key
    Private Const sBackupDateKey As String = "BackupDate" 'oldest date to check
    Private Const SpaceChar As String = " " 'white space
    Private Const Empty As String = ""  'empty string
    Private Const MaxBrokenMsg As Integer = 9   'maximum breaking message
    Private Const MaxMessages As Integer = 10000    'maximum messages in object
    Private Const MaxMessageLen As Integer = 160   'maximum characters for one SMS message
    Private Const MaxMessageID As Integer = 999999999   'maximum number of Message ID
    Private Const MaxRefreshCount As Integer = 10   'maximum connection refresh
    Private Const MaxSendBatch As Integer = 200      'maximum messages in one batch
    Private Const StdTimeOut As Integer = 60    'standard timeout
    Private Const ConcatDelay As Integer = 30    'delay for concatenating messages
    Private Const ReplyDelay As Integer = 60
    Private Const ServerCount As Integer = 3    'number of ELDATEC servers to try
    Private Const VersionInfo As String = ".NET_API_1.0"    'version information

    'Error definitions
    Private Const errNone As Integer = 0


    'custom enumerators
    Public Enum enIDMode
        idDefault = 1
        idUserDefined = 2
    End Enum

    Public Enum enValidPeriod
        vpDefault = 168
        vpMinimum = 0
        vpOneHour = 11
        vpSixHours = 71
        vpOneDay = 167
        vpThreeDays = 169
        vpOneWeek = 173
        vpMaximum = 255
    End Enum

    'class private variables
    Private lIDMode As enIDMode         'message unique ID setting mode
    Private bAutoSplit As Boolean       'automatic breaking and concatenate messages
    Private bAutoCheck As Boolean       'automatic check connection
    Private bAutoConfirm As Boolean     'automatic confirm in CheckReply
    Private bSecureTransfer As Boolean  'use HTTP/S ?
    Private lTimeOut As Long            'port timeout
    Private sLastResponse As String     'the latest server response message
    Private sIntlPrefix As String       'International country prefix code (set to Australian)
    Private sUserName As String         'ELDATEC account username
    Private sPassword As String         'ELDATEC account Password
    Private sProxyAddress As String     'proxy address
    Private sProxyUserName As String    'proxy username
    Private sProxyPassword As String    'proxy password
    Private bValidityPeriod As Byte     'period messages valid setting (in hours)
    Private bDeliveryReport As Boolean  'request report on delivery ?
    Private bReplyFound As Boolean      'is reply found ?
    Private lCreditsLeft As Long        'credits left in the default account
    Private sEmailAddress As String     'email address to as an alternative to username
    Private sVersionInfo As String      'version information

    'file for saving replies
    Private sReplyFile As String

    'batch size for sending
    Private bBatchSize As Byte        'maximum number of messages to be sent together

    'all ELDATEC server addresses
    Private sServerList() As String

    Private sURIHeader As String    'http type
    Private lLastTimeStamp As Long  'timestamp last used
    Private lRefreshCount As Long   'how many times so far to refresh connection
    Private sRecipientNumber As String  'recipient number of next message
    Private sMessageText As String      'content of next message
    Private lMessageDelay As Long       'delay for next message
    Private lMessageID As Long          'unique ID of next message
    Private bValid As Byte      'valid period of next message in hours
    Private bReport As Boolean  'request report on delivery of next message

    'associated objects
    Private colMessages As New Messages 'collection of messages
    Private colReplies As New Replies   'collection of replies


    'public properties declarations

    'Account information
    Public ReadOnly Property UserName() As String
        Get
            Return sUserName
        End Get
    End Property

    Public ReadOnly Property Password() As String
        Get
            Return sPassword
        End Get
    End Property

    'the latest server response message for debugging purposes
    Public ReadOnly Property LastResponse() As String
        Get
            LastResponse = sLastResponse
        End Get
    End Property

    'collection of Messages to be sent
    Public ReadOnly Property Messages() As Messages
        Get
            Messages = colMessages
        End Get
    End Property

    'collection of Replies retrieved from ELDATEC server
    Public ReadOnly Property Replies() As Replies
        Get
            Replies = colReplies
        End Get
    End Property

    'prepaid credits left
    Public ReadOnly Property PrepaidCreditsLeft() As Long
        Get
            ' Every read makes a login round trip, and gateway errors throw from this getter.
            ' After a 100 reply the value is -1.
            Dim lErr As Long
            lErr = ChangeUser(sUserName, sPassword)
            If lErr = errNone Then PrepaidCreditsLeft = lCreditsLeft Else PrepaidCreditsLeft = -2
        End Get
    End Property

    'reply found ?
    Public ReadOnly Property ReplyFound() As Boolean
        Get
            ReplyFound = bReplyFound
        End Get
    End Property

    'batch size for sending
    Public WriteOnly Property BatchSize() As Byte
        Set(ByVal Value As Byte)
            bBatchSize = Value
        End Set
    End Property

    'optional application version information
    Public WriteOnly Property AppVersion() As String
        Set(ByVal Value As String)
            sVersionInfo = Value
        End Set
    End Property

    'optional email address as alternative to username
    Public WriteOnly Property EmailAddress() As String
        Set(ByVal Value As String)
            sEmailAddress = Value
        End Set
    End Property

    'proxy address
    Public Property ProxyAddress() As String
        Get
            ProxyAddress = sProxyAddress
        End Get
        Set(ByVal Value As String)
            sProxyAddress = Value
        End Set
    End Property

    'proxy username
    Public Property ProxyUsername() As String
        Get
            ProxyUsername = sProxyUserName
        End Get
        Set(ByVal Value As String)
            sProxyUserName = Value
        End Set
    End Property

    'proxy password
    Public Property ProxyPassword() As String
        Get
            ProxyPassword = sProxyPassword
        End Get
        Set(ByVal Value As String)
            sProxyPassword = Value
        End Set
    End Property

    'set using secured mode
    Public Property SecureTransfer() As Boolean
        Get
            SecureTransfer = bSecureTransfer
        End Get
        Set(ByVal Value As Boolean)
            bSecureTransfer = Value
            If bSecureTransfer Then
                sURIHeader = "https://"
            Else
                sURIHeader = "http://"
            End If
        End Set
    End Property

    'international prefix, must be in "+XX..." format
    Public Property IntlPrefix() As String
        Get
            IntlPrefix = sIntlPrefix
        End Get
        Set(ByVal Value As String)
            ' Values shorter than two characters or not starting with "+" are ignored, and the old
            ' prefix is kept.
            If Len(Value) >= 2 Then
                If Left(Value, 1) = sIntlSymbol Then sIntlPrefix = Value
            End If
        End Set
    End Property

    'message unique ID setting mode
    Public Property IDMode() As enIDMode
        Get
            IDMode = lIDMode
        End Get
        Set(ByVal Value As enIDMode)
            lIDMode = Value
        End Set
    End Property

    'message unique ID
    Public Property MessageID() As Long
        Get
            MessageID = lMessageID
        End Get
        Set(ByVal Value As Long)
            ' Out-of-range IDs are stored as 0 rather than rejected.
            If Value < 0 Or Value > MaxMessageID Then lMessageID = 0 Else lMessageID = Value
        End Set
    End Property

    'next message recipient
    Public Property RecipientNumber() As String
        Get
            RecipientNumber = sRecipientNumber
        End Get
        Set(ByVal Value As String)
            sRecipientNumber = Value
        End Set
    End Property

    'next message text.
    Public Property MessageText() As String
        Get
            MessageText = sMessageText
        End Get
        Set(ByVal Value As String)
            sMessageText = Value
        End Set
    End Property

    'next message delay
    Public Property MessageDelay() As Long
        Get
            MessageDelay = lMessageDelay
        End Get
        Set(ByVal Value As Long)
            If Value < 0 Then Value = 0
            lMessageDelay = Value
        End Set
    End Property

    'next message validity period         
    Public Property ValidityPeriod() As Byte
        Get
            ValidityPeriod = bValid
        End Get
        Set(ByVal Value As Byte)
            bValid = Value
        End Set
    End Property

    'does next message includes delivery report ?
    Public Property DeliveryReport() As Boolean
        Get
            DeliveryReport = bReport
        End Get
        Set(ByVal Value As Boolean)
            bReport = Value
        End Set
    End Property

    'automatic breaking and concatenate messages
    Public Property AutoSplit() As Boolean
        Get
            AutoSplit = bAutoSplit
        End Get
        Set(ByVal Value As Boolean)
            bAutoSplit = Value
        End Set
    End Property

    'automatic check connection ?
    Public Property AutoCheck() As Boolean
        Get
            AutoCheck = bAutoCheck
        End Get
        Set(ByVal Value As Boolean)
            bAutoCheck = Value
        End Set
    End Property

    'automatic confirm in CheckReply
    Public Property AutoConfirm() As Boolean
        Get
            AutoConfirm = bAutoConfirm
        End Get
        Set(ByVal Value As Boolean)
            bAutoConfirm = Value
        End Set
    End Property

    'port timeout
    Public Property TimeOut() As Long
        Get
            TimeOut = lTimeOut
        End Get
        Set(ByVal Value As Long)
            ' Negative values fall back to 60 seconds; zero is kept.
            If Value < 0 Then lTimeOut = StdTimeOut Else lTimeOut = Value
        End Set
    End Property

    'file which contains replies and delivery reports
    Public Property ReplyFile() As String
        Get
            ReplyFile = sReplyFile
        End Get
        Set(ByVal Value As String)
            sReplyFile = Value
        End Set
    End Property

    'methods declarations

    'determine if its ok to check replies or delivery reports again
    Private Function IsReadyToCheck() As Boolean
        Dim lastcheck As String
        Dim lastchecktime As DateTime

        ' Stored with SaveSetting, so the time lives in the current user's registry and is shared
        ' by every instance on that account.
        lastcheck = GetSetting("ELDATEC", "Temp", sLastCheckKey)
        IsReadyToCheck = True

        If Not IsDate(lastcheck) Then
            ' With no stored time, the first check is allowed and its time is recorded.
            lastchecktime = Now
            WriteReg(sLastCheckKey, lastchecktime)
        Else
            lastchecktime = CDate(lastcheck)
            ' Each further check needs at least 60 seconds since the last one.
            If DateDiff("s", lastchecktime, Now) < StdTimeOut Then IsReadyToCheck = False
        End If
    End Function

    Private Function IsCheckAll() As Boolean
        Dim backupdate As String
        Dim backuptime As DateTime

        backupdate = GetSetting("ELDATEC", "Temp", sBackupDateKey)
        IsCheckAll = False

        If IsDate(backupdate) Then
            backuptime = CDate(backupdate)
            ' DateDiff "d" counts midnights crossed, so a date three calendar days back still
            ' counts.
            If DateDiff("d", backuptime, Now) <= 3 Then IsCheckAll = True
        End If
    End Function

    'find the position to break the string, return 0 if Start Position has invalid value or no break possible
    Private Function BreakPos(ByVal Str As String, ByVal StartPos As Long) As Long
        Dim i As Long
        Dim ch As Char

        ' A string shorter than StartPos gives 0, which BreakMessage uses as its signal to stop.
        If StartPos > Len(Str) Or StartPos < 1 Then BreakPos = 0 : Exit Function

        ' Scans backwards from StartPos. The break character it finds stays at the end of the
        ' left-hand piece.
        For i = StartPos To 1 Step -1
            ch = CChar(Mid(Str, i, 1))
            Select Case ch
                Case " ", ".", ",", ";", "!", vbCr, vbLf    'break chars
                    BreakPos = i : Exit Function
            End Select
        Next

        ' There is no break character up to StartPos, so the text is cut hard at StartPos.
        BreakPos = StartPos
    End Function

    'break the string into set of strings and return Error Code, each part is below MaxMessageLen
    Private Function BreakMessage(ByVal MessageText As String, ByRef Result() As String) As Long
        Dim i, BreakPoint As Long, sOriginal As String
        Dim cnt As Long = 0
        Dim sParts() As String

        sOriginal = MessageText

        ' The first part is cut at character 152 (160 - 9 + 1) at the latest, so its "...(1/N)"
        ' suffix still fits in 160. The suffix is eight characters while N is a single digit.
        BreakPoint = BreakPos(sOriginal, MaxMessageLen - MaxBrokenMsg + 1)
        If BreakPoint = 0 Then  'no break possible
            ReDim Preserve sParts(1)
            sParts(1) = sOriginal
        Else    'break string into several small pieces
            Do
                ReDim Preserve sParts(cnt)
                sParts(cnt) = Left(sOriginal, BreakPoint)
                sOriginal = Right(sOriginal, Len(sOriginal) - BreakPoint)
                ' Later parts are cut at character 155 (160 - 9 + 4) at the latest, which leaves
                ' five characters for the "(k/N)" prefix. The loop stops once the remainder is
                ' shorter than 155, because BreakPos then returns 0.
                BreakPoint = BreakPos(sOriginal, MaxMessageLen - MaxBrokenMsg + 4)
                cnt = cnt + 1
            Loop Until BreakPoint = 0

            'there's still a fraction left
            If Trim(sOriginal) <> Empty Then
                ReDim Preserve sParts(cnt)
                sParts(cnt) = sOriginal
            End If

            ' UBound is the last index, so up to ten parts are accepted and eleven or more throw.
            If UBound(sParts) > MaxBrokenMsg Then Throw(New MessageTooLongException)

            For i = LBound(sParts) To UBound(sParts)
                If i = LBound(sParts) Then
                    ' Part 1 is marked at its end and every later part at its start. With three
                    ' parts, for example, the marks are "...(1/3)", "(2/3)" and "(3/3)".
                    sParts(i) += "...(1/" & UBound(sParts) + 1 & ")"
                Else
                    sParts(i) = "(" & i + 1 & "/" & UBound(sParts) + 1 & ")" & sParts(i)
                End If
            Next i
            Result = sParts
            BreakMessage = errNone
        End If
    End Function

    Private Function GetTimeStamp(ByVal ExtraId As Long) As Long
        Dim timecode As Byte, timestamp As Long, lrc As DateTime
        Dim msg As String, tmpstr As String

        timecode = CByte(Now.DayOfWeek.ToString("D"))
        timestamp = CLng(Now.TimeOfDay.TotalSeconds)

        ' Only the last three digits of the buffer count are used, so IDs built in the same second
        ' repeat every 1000 messages.
        ExtraId = ExtraId Mod 1000

        If ExtraId = 0 And timecode * 100000 + timestamp = lLastTimeStamp Then
            lrc = Now
            Do
                System.Windows.Forms.Application.DoEvents()
            Loop While DateDiff("s", lrc, Now) < 1
            timestamp = CLng(Now.TimeOfDay.TotalSeconds)
        End If

        ' Day of week (0-6) times 100000, plus seconds since midnight, then three digits of
        ' ExtraId appended. For example, Tuesday 10:00:00 with ExtraId 5 gives 236000 and then
        ' 236000005. Even the largest day and time stay below MaxMessageID.
        timestamp = timecode * 100000 + timestamp
        msg = CStr(timestamp) & Format(ExtraId, "000")
        lLastTimeStamp = timestamp
        GetTimeStamp = CLng(msg)
    End Function

    'access the gateway: sends the content and receives the reply of the gateway
    Private Function SMSGatewayAccess(ByVal Content As String, Optional ByVal AllServer As Boolean = False, _
        Optional ByVal RecordBackup As Boolean = False) As Long
        Dim Msg As String, Response As String, ReplyCode As Long, lPos1 As Long, lPos2 As Long, lRes As Long, NewPass As String, j As Long
        Dim bSuccess As Boolean

        ' Credentials go with every request, so nothing reaches the gateway before SMSConnect has
        ' set them.
        If Trim(sUserName) = Empty Or Trim(sPassword) = Empty Then Throw(New NotConnectedException)

        ' Header lines come first, and Content supplies the command lines and its own "." end
        ' mark.
        Msg = "eldatec" & vbCrLf
        Msg += "USER=" & Trim(sUserName) & "#" & vbCrLf
        Msg += "PASSWORD=" & Trim(sPassword) & vbCrLf
        Msg += Content

        j = 0
        Do
            ' Servers are tried in list order, and only a transport failure moves on to the next
            ' one. Any response that arrives either ends the loop or throws.
            If InetAccess(sServerList(j), Empty, sPOSTMethod, Response, Msg) Then
                bSuccess = True
                ' lPos1 points just past "<BODY>", and only the text between the two tags is kept.
                lPos1 = InStr(Response, sOpenBody) + Len(sOpenBody)
                lPos2 = InStr(Response, sCloseBody)
                If lPos1 > 0 And lPos2 > 0 And lPos1 < lPos2 Then
                    Response = Mid(Response, lPos1, lPos2 - lPos1)

                    sLastResponse = Response
                    ' Val reads the leading digits, so a body such as "120 OK ..." yields 120.
                    ReplyCode = CLng(Val(Response))
                    lRes = 0
                    Select Case ReplyCode
                        Case 100    'authentication OK
                            ' -1 marks that this answer carries no credit figure.
                            lCreditsLeft = -1
                            lRes = 0
                            Exit Do
                        Case 120    'OK and part of credits information
                            lPos1 = InStr(Response, "OK") + 2
                            ' The credit count is the text between "OK" and "credit". For example,
                            ' "120 OK 250 credits" gives 250.
                            lCreditsLeft = CLng(Val(Trim(Mid(Response, lPos1, InStr(Response, "credit") - lPos1))))
                            Exit Do ' Exit Do if 120
                        Case 150    'reply found
                            ParseReply(Response)
                            Exit Do ' Exit Do if 150
                        Case 510
                            Throw(New WrongUserPassException)
                        Case 520
                            Throw(New InsufficientDailyCreditException)
                        Case 540
                            Throw(New InsufficientCreditException)
                        Case Else
                            Throw(New InetInvalidResponseException)
                    End Select
                Else
                    sLastResponse = Response
                    Throw(New InetInvalidResponseException)
                End If
            Else 'failed
                If j >= ServerCount - 1 Then   'no more server
                    ' With AutoCheck on, a failed server is logged only when the test page is
                    ' reachable. If the connection test fails, the request throws at once without
                    ' trying the remaining servers.
                    If AutoCheck Then
                        If IsInternetConnected() Then
                            WriteFailReport(sServerList(j), Len(Msg), Now)
                            Throw(New InetServerDownException)
                        Else
                            Throw(New InetNoConnectionException)
                        End If
                    Else
                        Throw(New InetGeneralException)
                    End If
                Else   'try the next server
                    If AutoCheck Then
                        If IsInternetConnected() Then
                            WriteFailReport(sServerList(j), Len(Msg), Now)
                        Else
                            Throw(New InetNoConnectionException)
                        End If
                    End If
                End If
            End If
            j += 1
        Loop Until bSuccess Or j >= (ServerCount)

        ' lRes is 0 on every path that gets here; every failure leaves as an exception.
        SMSGatewayAccess = lRes
    End Function

    Private Function InetAccess(ByVal Host As String, ByVal Path As String, ByVal Method As String, _
        ByRef Result As String, Optional ByVal PostData As String = sDefaultParam) As Boolean
        Dim Req As WebRequest
        Dim Res As WebResponse
        Dim Stream As StreamReader

        ' Only exceptions inside the Try block below become a False result. Errors while building
        ' the request or the proxy propagate to the caller.
        Req = WebRequest.Create(sURIHeader & Host & Path)
        If sProxyAddress <> Empty Then
            Dim ProxyObj As New WebProxy
            ProxyObj = CType(Req.Proxy, WebProxy)
            Dim ProxyServer As New Uri(sProxyAddress)
            ProxyObj.Address = ProxyServer
            ProxyObj.Credentials = New NetworkCredential(sProxyUserName, sProxyPassword)
            Req.Proxy = CType(ProxyObj, IWebProxy)
        End If
        Req.Method = Method
        ' TimeOut is held in seconds; for example, 60 becomes 60000 ms.
        Req.Timeout = CInt(lTimeOut * 1000)
        Req.ContentType = "application/x-www-form-urlencoded"

        Try
            If Method = sPOSTMethod Then
                Dim st As New StreamWriter(Req.GetRequestStream)
                st.Write(PostData)
                st.Close()
            End If
            Res = Req.GetResponse
            Stream = New StreamReader(Res.GetResponseStream)
            Dim ret As String = Stream.ReadToEnd()
            Res.Close()
            Result = ret
            InetAccess = True
        Catch ex As Exception
            Result = Empty
            ' SMSGatewayAccess overwrites this whenever it parses a response.
            sLastResponse = ex.Message  'just in case the app want to check it
            InetAccess = False
        End Try
    End Function

    'used by Connect and ChangePassword method
    Private Function ChangeUser(ByVal UserName As String, ByVal Password As String) As Long
        Dim Msg As String, Reply As Long

        ' The credentials are kept even when the gateway rejects them and this call throws.
        sUserName = UserName
        sPassword = Password

        Msg = Empty
        If Trim(sEmailAddress) <> Empty Then Msg += "EMAIL=" & Trim(sEmailAddress) & vbCrLf
        Msg += "VER=" & Trim(sVersionInfo) & vbCrLf
        ' An empty MESSAGES block with only the end mark serves as a login check.
        Msg += "MESSAGES" & vbCrLf
        Msg += "." & vbCrLf   'ending of message body mark

        Reply = SMSGatewayAccess(Msg)
        ChangeUser = Reply
    End Function

    Private Sub WriteReg(ByVal KeyName As String, ByVal CheckTime As DateTime)
        Dim lastchecktime As String

        lastchecktime = CheckTime.ToString(sFullDTFormat)
        SaveSetting("ELDATEC", "Temp", KeyName, lastchecktime)
    End Sub

    Private Sub ParseReply(ByVal RawResponse As String)
        Dim MessageId As Long, Delay As Long, pos1 As Integer, pos2 As Integer, pos3 As Integer
        Dim bufferStr As String
        Dim RawMsg() As String, oneMessage As Reply

        ' Only the entries of the latest response remain.
        colReplies.Clear()

        RawMsg = Split(RawResponse, vbCrLf)

        For MessageId = LBound(RawMsg) To UBound(RawMsg)
            pos1 = InStr(RawMsg(MessageId), Space(1)) 'first space
            pos2 = InStr(pos1 + 1, RawMsg(MessageId), Space(1))   'second space
            pos3 = InStr(pos2 + 1, RawMsg(MessageId), Space(1))   'third space
            ' Skips blank lines, the line starting with the 150 code, and lines with no space
            ' after a leading field.
            If Trim(RawMsg(MessageId)) <> Empty And Val(RawMsg(MessageId)) <> 150 And pos1 > 1 Then
                bReplyFound = True
                oneMessage = New Reply  'create new reply object (each reply)
                oneMessage.MessageId = CLng(Left(RawMsg(MessageId), pos1 - 1))
                ' Three spaces mark a reply in the form "ID phone delay text".
                If pos2 > 1 And pos3 > 1 Then
                    oneMessage.PhoneNumber = Mid(RawMsg(MessageId), pos1 + 1, pos2 - pos1 - 1)
                    oneMessage.Delay = CLng(Mid(RawMsg(MessageId), pos2 + 1, pos3 - pos2 - 1))
                    oneMessage.ReportStatus = Reply.MessageStatus.rptNone    'this is a reply
                    'there's content
                    If Len(RawMsg(MessageId)) - pos3 > 0 Then oneMessage.MessageText = Right(RawMsg(MessageId), Len(RawMsg(MessageId)) - pos3) Else oneMessage.MessageText = Empty
                    colReplies.Add(oneMessage)  'add reply object to collection
                Else
                    ' Otherwise the line is a delivery report "ID status delay", and only statuses
                    ' 1, 2 and 3 are kept.
                    bufferStr = Mid(RawMsg(MessageId), pos1 + 1, 1)
                    If bufferStr = "1" Or bufferStr = "2" Or bufferStr = "3" Then
                        oneMessage.Delay = CLng(Right(RawMsg(MessageId), Len(RawMsg(MessageId)) - pos2))
                        oneMessage.ReportStatus = CByte(bufferStr)    'this is a report
                        oneMessage.MessageText = Empty
                        oneMessage.PhoneNumber = Empty
                        colReplies.Add(oneMessage)
                    End If
                End If
            End If
        Next
    End Sub

    'Used to free space after sending in non-autocheck mode
    Private Sub ClearFirstBatch()
        ' Removes exactly what SendMessages just sent: the first bBatchSize messages (at least
        ' one, as SendMessages always sends one), or all of them.
        If colMessages.Count <= Math.Max(bBatchSize, 1) Then
            ' This also resets the next-message fields, not only the buffer.
            ClearMessages()
        Else
            ' Deleting from the highest index down keeps the lower indexes valid.
            For i As Long = Math.Max(bBatchSize, 1) - 1 To 0 Step -1
                colMessages.RemoveAt(CInt(i))
            Next
        End If
    End Sub

    Private Sub WriteFailReport(ByVal MachineName As String, ByVal NumberOfBytes As Long, ByVal SentTime As DateTime)
        Dim msg As StreamWriter

        ' Appends to a file in the current directory. Each line holds the host, the request length
        ' in characters and the local time.
        msg = File.AppendText(sReportFile)
        msg.WriteLine(MachineName & Space(1) & CStr(NumberOfBytes) & Space(1) & SentTime.ToString(sFullDTFormat))
        msg.Flush()
        msg.Close()
    End Sub

    Private Sub SendFailReport()
        Dim Msg As String, ReportFile As String, Res As Long
        Dim sr As StreamReader

        ' Nothing is sent when no report file exists in the current directory.
        If Dir(sReportFile) = Empty Then Exit Sub

        Msg = "REPORT" & vbCrLf
        sr = File.OpenText(sReportFile)
        ReportFile = sr.ReadLine()
        Do While Not (ReportFile Is Nothing)
            Msg = Msg & ReportFile & vbCrLf
            ReportFile = sr.ReadLine()
        Loop
        sr.Close()
        Msg += "." & vbCrLf

        Res = SMSGatewayAccess(Msg)
        ' The log is deleted only after the gateway accepted it; otherwise it stays for the next
        ' connect.
        If Res = errNone Then Kill(sReportFile)
    End Sub

    'check mobile number format is valid and convert it to the international format
    Public Function IsValidPhoneNumber(ByRef PhoneNumber As String) As Boolean
        Dim i As Long, ch As Char, out As String
        Dim numlen As Long, validlen As Boolean = False

        IsValidPhoneNumber = False

        out = Empty
        For i = 1 To Len(PhoneNumber)
            ch = CChar(Mid(PhoneNumber, i, 1))
            ' Only digits are kept, plus a "+" that is the very first character of the input.
            ' Leading spaces must therefore be trimmed before calling.
            If (ch >= "0" And ch <= "9") Or (ch = "+" And i = 1) Then out += CStr(ch)
        Next

        'convert to international number format
        If Left(out, 1) <> sIntlSymbol Then
            'Australian number special
            If sIntlPrefix = sAustralianPrefix Then
                If Left(out, Len("04")) = "04" Then
                    ' For example, "0412 345 678" becomes "+61412345678".
                    out = sIntlSymbol & "614" & Right(out, Len(out) - Len("04"))
                Else
                    ' PhoneNumber is left unchanged on this early return.
                    Return False  'invalid
                End If
            Else    'other country
                If Left(out, 1) = "0" Then out = Right(out, Len(out) - 1)
                ' For example, with prefix "+44", "07700 900123" becomes "+447700900123".
                out = sIntlPrefix & out
            End If
        End If

        'validate number
        IsValidPhoneNumber = False
        If Left(out, Len(sAustralianPrefix)) = sAustralianPrefix Then   'Australian number length check
            ' An Australian number is valid only as "+614" followed by eight digits, twelve
            ' characters in all.
            If Left(out, Len(sAustralianPrefix & "4")) = sAustralianPrefix & "4" And Len(out) = 12 Then IsValidPhoneNumber = True
        Else                                                                'general number length check
            ' Other numbers need 11 to 16 characters, including the "+".
            If Len(out) >= 11 And Len(out) <= 16 Then IsValidPhoneNumber = True
        End If

        ' The normalised form is written back even when the result is False.
        PhoneNumber = out
    End Function

    Public Function IsInternetConnected() As Boolean
        Dim res As String, Original As String

        IsInternetConnected = False

        Original = sURIHeader

        ' The test page is always fetched over plain HTTP. The previous scheme is restored below
        ' even when the request fails.
        sURIHeader = "http://"

        ' Timer makes the query string change from call to call, so a cached copy of the test file
        ' is less likely to be returned.
        If InetAccess(sHostSite, sTestFile & "?random=" & Timer, sGETMethod, res) Then
            If Left(res, Len(sTestHeader)) = sTestHeader Then IsInternetConnected = True
        End If

        sURIHeader = Original
    End Function

    'connect to ELDATEC gateway
    Public Function SMSConnect(ByVal UserName As String, ByVal Password As String) As Long
        If UserName = Empty Or Password = Empty Then Throw(New WrongUserPassException)
        SMSConnect = ChangeUser(UserName, Password)
        If SMSConnect = errNone Then sLastResponse = "Successfully connected."
        ' Sent after login because every gateway request needs the stored credentials. If a report
        ' is sent, the server's response replaces the message set above.
        SendFailReport()
    End Function

    'change the account password
    Public Function ChangePassword(ByVal NewPassword As String) As Long
        Dim Msg As String, Reply As Long

        If Trim(NewPassword) = Empty Then Throw(New InvalidNewPasswordException)

        Msg = "NEWPASSWORD=" & NewPassword & vbCrLf
        Msg += "MESSAGES" & vbCrLf
        Msg += "." & vbCrLf   'ending of message body mark

        Reply = SMSGatewayAccess(Msg, True)
        sPassword = NewPassword
        If Reply = errNone Then sLastResponse = "Password is successfully changed."

        ChangePassword = Reply
    End Function

    'add new message to send buffer, return errNone if success
    Public Function AddMessage() As Long
        Dim msgArray() As String
        Dim OneMessage As Message, i As Long
        Dim doBreak As Boolean = False

        If colMessages.Count >= MaxMessages Then Throw(New BatchFullException)
        ' With user-defined IDs, an ID rejected by the MessageID setter is stored as 0 and fails
        ' here.
        If lIDMode = enIDMode.idUserDefined And (lMessageID < 1 Or lMessageID > MaxMessageID) Then Throw(New InvalidMessageIDException)

        sRecipientNumber = Trim(sRecipientNumber)
        ' Replaces RecipientNumber with its international form.
        If Not IsValidPhoneNumber(sRecipientNumber) Then Throw(New InvalidPhoneNumberException)
        sMessageText = Trim(sMessageText)
        If sMessageText = Empty Then Throw(New EmptyMessageTextException)

        If Len(sMessageText) > MaxMessageLen Then
            If bAutoSplit Then  'break it up
                doBreak = True  'should break this message
                If BreakMessage(sMessageText, msgArray) Then Throw(New MessageTooLongException)
            Else
                Throw(New MessageTooLongException)
            End If
        End If

        'auto set message id
        If lIDMode = enIDMode.idDefault Then
            ' The buffer count supplies the last three digits, so IDs made within one second
            ' differ while the count differs.
            lMessageID = GetTimeStamp(colMessages.Count)
        End If

        If doBreak Then 'should break this message
            For i = LBound(msgArray) To UBound(msgArray)
                OneMessage = New Message
                ' All parts of a split text share one ID.
                OneMessage.MessageId = lMessageID
                OneMessage.PhoneNumber = sRecipientNumber
                OneMessage.ValidityPeriod = bValid
                OneMessage.DeliveryReport = bReport
                ' Each part is delayed 30 seconds more than the one before. For example, a delay
                ' of 0 gives 0, 30 and 60 for three parts.
                OneMessage.Delay = CLng(lMessageDelay + i * ConcatDelay)
                OneMessage.MessageText = msgArray(i)
                colMessages.Add(OneMessage)
            Next i
        Else
            OneMessage = New Message
            OneMessage.MessageId = lMessageID
            OneMessage.PhoneNumber = sRecipientNumber
            OneMessage.ValidityPeriod = bValid
            OneMessage.DeliveryReport = bReport
            OneMessage.Delay = lMessageDelay
            OneMessage.MessageText = sMessageText
            colMessages.Add(OneMessage)
        End If

        ' The ID is cleared after each add, so user-defined mode needs a fresh MessageID for every
        ' message.
        lMessageID = 0
        AddMessage = errNone
    End Function

    'you can use AddMessageEx instead of using IDMode, RecipientNumber, MessageText, MessageDelay, MessageID, ValidityPeriod, DeliveryReport and AddMessage separately.
    Public Function AddMessageEx(Optional ByVal PhoneNumber As String = sDefaultParam, _
        Optional ByVal MessageText As String = sDefaultParam, Optional ByVal Delay As Long = lDefaultParam, _
        Optional ByVal Id As Long = lDefaultParam, Optional ByVal Valid As Byte = CByte(enValidPeriod.vpDefault), _
        Optional ByVal RequestReport As Boolean = False) As Long
        'change parameters
        If PhoneNumber <> sDefaultParam Then sRecipientNumber = PhoneNumber
        ' A phone number or text equal to sDefaultParam means "not supplied" and keeps the value
        ' set through the properties. Delay and Id use -1 the same way.
        If MessageText <> sDefaultParam Then sMessageText = MessageText
        If Delay <> lDefaultParam Then lMessageDelay = Delay
        If Id <> lDefaultParam Then lMessageID = Id
        ' Validity and the report flag always overwrite the properties; they default to vpDefault
        ' and no report.
        bValid = Valid
        bReport = RequestReport

        ' add the message
        AddMessageEx = AddMessage()
    End Function

    'send the batch of messages to ELDATEC server, return errNone if success
    Public Function SendMessages() As Long
        Dim TmpMsg, RowData As String, i, j As Long, Result As Long
        Dim Failed As Boolean

        If colMessages.Count = 0 Then Throw(New EmptyMessageTextException)

        Do
            RowData = "MESSAGES2.0" & vbCrLf
            i = 0
            Do
                ' Each row holds ID, number, delay, validity, a report flag of 1 or 0, then the
                ' text, separated by spaces.
                TmpMsg = colMessages(CInt(i)).MessageId & Space(1)
                TmpMsg += colMessages(CInt(i)).PhoneNumber & Space(1)
                TmpMsg += colMessages(CInt(i)).Delay & Space(1)
                TmpMsg += colMessages(CInt(i)).ValidityPeriod & Space(1)
                TmpMsg &= IIf(colMessages(CInt(i)).DeliveryReport, "1" & Space(1), "0" & Space(1))
                TmpMsg += colMessages(CInt(i)).MessageText

                'replace CRLF char since due to protocol
                TmpMsg = Replace(TmpMsg, vbLf, "\n")
                TmpMsg = Replace(TmpMsg, vbCr, "\r")

                ' Raw CR and LF were replaced by two-character sequences above. This keeps each
                ' row on one line, since CRLF ends a row and "." ends the body.
                RowData += TmpMsg & vbCrLf
                i = i + 1
            Loop Until i >= bBatchSize Or i >= colMessages.Count
            RowData += "." & vbCrLf   'ending of message body mark

            ' A throw here leaves the failing batch and everything after it in the buffer. Batches
            ' sent earlier have already been removed.
            Result = SMSGatewayAccess(RowData, False, True)
            ' Result is errNone whenever the call returns, so the loop ends when the buffer is
            ' empty or an exception escapes.
            Failed = CBool(Result)
            If Not Failed Then
                sLastResponse = "Message(s) sent."
                ClearFirstBatch()
            End If
        Loop Until Failed Or colMessages.Count = 0

        SendMessages = Result
    End Function

    'retrieve replies and delivery reports from ELDATEC server. return errNone if success
    Public Function CheckReply() As Long
        Dim Msg As String, Reply As Long

        bReplyFound = False
        colReplies.Clear()

        ' Replies were already cleared above, so a denied check leaves Replies empty.
        If Not IsReadyToCheck() Then Throw(New CheckReplyDeniedException)

        Msg = "CHECKREPLY2.0" & vbCrLf
        Msg += "." & vbCrLf   'ending of message body mark

        Reply = SMSGatewayAccess(Msg, IsCheckAll())
        If Reply = errNone Then
            If bReplyFound Then
                If bAutoConfirm Then
                    Msg = "CONFIRM_RECEIVED" & vbCrLf
                    Msg += "." & vbCrLf   'ending of message body mark
                    ' The confirm result replaces the check result returned to the caller.
                    Reply = SMSGatewayAccess(Msg, IsCheckAll())
                End If
                sLastResponse = "Some replies or delivery reports retrieved."
            Else
                sLastResponse = "No replies or reports retrieved."
            End If
        End If

        ' Reached only when no exception was thrown, so a failed request does not start the
        ' 60-second wait.
        WriteReg(sLastCheckKey, Now)

        CheckReply = Reply
    End Function

    Public Function ConfirmReply() As Long
        Dim Msg As String, Reply As Long

        Msg = "CONFIRM_RECEIVED" & vbCrLf
        Msg += "." & vbCrLf   'ending of message body mark

        Reply = SMSGatewayAccess(Msg, IsCheckAll())
        sLastResponse = "Replies or delivery reports retrieval confirmed."
        ConfirmReply = Reply
    End Function

    Public Function CheckReplyEx() As Long
        Dim Reply As Long, i As Long
        Dim OneReply As Reply

        OneReply = New Reply

        ' Checked before any network access, so a missing file name costs no request.
        If Trim(sReplyFile) = Empty Then Throw(New InvalidReplyFileException)

        Reply = CheckReply()
        If Reply = errNone Then
            Dim msg As StreamWriter

            msg = File.AppendText(sReplyFile)

            ' Writes one tab-separated line per reply: ID, status, delay, phone number, text.
            ' Lines are appended to what the file already holds.
            For Each OneReply In Me.Replies
                msg.WriteLine(OneReply.MessageId & Chr(9) & OneReply.ReportStatus & Chr(9) & OneReply.Delay & Chr(9) & OneReply.PhoneNumber & Chr(9) & OneReply.MessageText)
            Next

            msg.Flush()
            msg.Close()
        End If

        CheckReplyEx = Reply
    End Function

    'clear the message buffer
    Public Sub ClearMessages()
        sRecipientNumber = Empty
        sMessageText = Empty
        lMessageDelay = 0
        lMessageID = 0
        colMessages.Clear()
    End Sub

    Public Sub New()
        ' List order is the failover order used by SMSGatewayAccess.
        ReDim sServerList(ServerCount - 1)
        sServerList(0) = "smsmaster.smsgateway.example"
        sServerList(1) = "smsmaster1.smsgateway.example"
        sServerList(2) = "smsmaster2.smsgateway.example"
        sIntlPrefix = sAustralianPrefix     'Default Australian
        lIDMode = enIDMode.idDefault
        bValid = CByte(enValidPeriod.vpDefault)    'based on OS period default setting
        lTimeOut = StdTimeOut
        bReport = False
        bAutoSplit = False
        bAutoCheck = True
        bAutoConfirm = True
        bSecureTransfer = True
        sURIHeader = "https://"
        lRefreshCount = 0
        bBatchSize = MaxSendBatch
        sVersionInfo = VersionInfo
        sReplyFile = "reply.txt"
        ' Called last so the next-message fields start empty, with delay and ID at 0.
        ClearMessages()
    End Sub
End Class
