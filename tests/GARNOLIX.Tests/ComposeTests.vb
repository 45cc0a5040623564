Imports GARNOLIX
Imports Xunit

' Rules of composing a message that need no gateway.
Public Class ComposeTests

    <Theory>
    <InlineData("0412 345 678", "+61", True, "+61412345678")>
    <InlineData("0312 345 678", "+61", False, "0312 345 678")>
    <InlineData("07700 900123", "+44", True, "+447700900123")>
    <InlineData("+61 412 34", "+61", False, "+6141234")>
    Public Sub PhoneNumberIsCheckedAndMadeInternational(number As String, prefix As String, valid As Boolean, result As String)
        Dim sms As New SMS
        sms.IntlPrefix = prefix
        Assert.Equal(valid, sms.IsValidPhoneNumber(number))
        ' The number is passed by reference and rewritten by the check. A valid "0412 345 678"
        ' under "+61" becomes "+61412345678", and "07700 900123" under "+44" becomes
        ' "+447700900123". An invalid number may still lose its spaces ("+61 412 34" gives
        ' "+6141234") or stay exactly as given ("0312 345 678").
        Assert.Equal(result, number)
    End Sub

    <Fact>
    Public Sub EmptyTextIsRefused()
        Dim sms As New SMS
        Assert.Throws(Of EmptyMessageTextException)(Function() sms.AddMessageEx("0412345678", "   "))
        ' A refused text must leave nothing behind in the buffer.
        Assert.Equal(0, sms.Messages.Count)
    End Sub

    <Fact>
    Public Sub LongTextNeedsAutoSplit()
        Dim sms As New SMS
        Dim text As String = New String("a"c, 200)
        ' Without AutoSplit, 200 characters are refused. With it on, the 401-character text is cut
        ' into parts of at most 160 characters each. Every part carries the number made
        ' international with the default prefix "+61".
        Assert.Throws(Of MessageTooLongException)(Function() sms.AddMessageEx("0412345678", text))
        sms.AutoSplit = True
        sms.AddMessageEx("0412345678", text & " " & text)
        Assert.True(sms.Messages.Count >= 2)
        For Each m As Message In sms.Messages
            Assert.True(Len(m.MessageText) <= 160)
            Assert.Equal("+61412345678", m.PhoneNumber)
        Next
    End Sub

    <Fact>
    Public Sub UserDefinedIdMustBeInRange()
        Dim sms As New SMS
        sms.IDMode = SMS.enIDMode.idUserDefined
        ' In user-defined mode, 1000000000 is refused, while 42 is stored unchanged as the message
        ' ID.
        Assert.Throws(Of InvalidMessageIDException)(Function() sms.AddMessageEx("0412345678", "hello", , 1000000000))
        sms.AddMessageEx("0412345678", "hello", , 42)
        Assert.Equal(42L, sms.Messages(0).MessageId)
    End Sub

    ' A buffer emptied and filled again within one second waits for the next second, so the ID does not repeat.
    <Fact>
    Public Sub RefilledBufferGetsANewId()
        Dim sms As New SMS
        sms.AddMessageEx("0412345678", "one")
        Dim first As Long = sms.Messages(0).MessageId
        sms.ClearMessages()
        sms.AddMessageEx("0412345678", "two")
        Assert.NotEqual(first, sms.Messages(0).MessageId)
    End Sub

End Class
