Imports GARNOLIX

' GARNOLIX example: connect to the SMS gateway, send one message, check replies.
'   mono GarnolixExample.exe <proxy address> <user> <password> <number> [<text>]
Module Program

    Function Main(args As String()) As Integer
        Dim sms As New SMS
        Try
            sms.ProxyAddress = args(0)
            sms.SMSConnect(args(1), args(2))
            Console.WriteLine("Connected: " & sms.PrepaidCreditsLeft & " credits left.")
            sms.AddMessageEx(args(3), If(args.Length > 4, args(4), "Hello from GARNOLIX"), , , , True)
            sms.SendMessages()
            Console.WriteLine(sms.LastResponse)
            sms.CheckReply()
            For Each r As Reply In sms.Replies
                Console.WriteLine(r.MessageId & " " & r.ReportStatus.ToString() & " " & r.PhoneNumber & " " & r.MessageText)
            Next
            Console.WriteLine(sms.LastResponse)
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.GetType().Name & ": " & sms.LastResponse)
            Return 1
        End Try
    End Function

End Module
