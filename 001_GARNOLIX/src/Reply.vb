''' <summary>
''' Holds one reply's fields, and ReportStatus stays rptNone, the enum's zero value, until it is
''' set.
''' </summary>
Public Class Reply

    Public MessageId As Long
    Public Delay As Long
    Public PhoneNumber As String
    Public MessageText As String
    Public ReportStatus As MessageStatus

    Public Enum MessageStatus

        rptNone
        rptPending
        rptDelivered
        rptFailed

    End Enum

End Class
