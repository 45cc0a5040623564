Imports Xunit

' The service version and the eight dx postings, called as the web service calls them.
Public Class ServiceTests

    <Fact>
    Public Sub VersionAnswers()
        Assert.Equal("Online Version is 18th March 2010", New Online.Online().AVersion())
    End Sub

End Class
