''' <summary>
''' Holds one message's data as public fields that callers set and read directly.
''' </summary>
Public Class Message

    Public Enum ValidPeriod

        vpDefault = 168
        vpMinimum = 0
        vpOneHour = 11
        vpSixHours = 71
        vpOneDay = 167
        vpThreeDays = 169
        vpOneWeek = 173
        vpMaximum = 255

    End Enum

    Public MessageId As Long
    Public PhoneNumber As String
    Public Delay As Long
    Public MessageText As String
    ''' <summary>
    ''' This field is a Byte, not a ValidPeriod, so it holds any value from 0 to 255, and every
    ''' ValidPeriod member fits in it.
    ''' </summary>
    Public ValidityPeriod As Byte
    Public DeliveryReport As Boolean

End Class
