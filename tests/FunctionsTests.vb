Imports System.Web
Imports IxmeRa.Weather.Common

Public Class FunctionsTests
    ''' <summary>
    ''' Builds a request for Default.aspx with the given query string. The expected results are the
    ''' path plus the query with the id toggled in the weather parameter, where ids are joined by
    ''' "O".
    ''' </summary>
    Private Shared Function Toggle(ByVal query As String, ByVal id As String) As String
        Return Functions.BuildQuerystringUrl(New HttpRequest("Default.aspx", "http://localhost/Default.aspx?" & query, query), id)
    End Function

    <Fact>
    Public Sub BuildQuerystringUrl_AddsTheIdToAPageWithoutOne()
        Assert.Equal("/Default.aspx?a=1&weather=w1", Toggle("a=1", "w1"))
    End Sub

    <Fact>
    Public Sub BuildQuerystringUrl_RemovesTheIdWhenItIsTheOnlyOne()
        ' Removing the only id drops the weather parameter but leaves the "&" before it.
        Assert.Equal("/Default.aspx?a=1&", Toggle("a=1&weather=w1", "w1"))
    End Sub

    <Fact>
    Public Sub BuildQuerystringUrl_AppendsAnotherIdToTheList()
        Assert.Equal("/Default.aspx?weather=w1Ow2", Toggle("weather=w1", "w2"))
    End Sub

    <Fact>
    Public Sub BuildQuerystringUrl_RemovesOneIdFromSeveral()
        Assert.Equal("/Default.aspx?weather=aOc", Toggle("weather=aObOc", "b"))
        Assert.Equal("/Default.aspx?weather=bOc", Toggle("weather=aObOc", "a"))
        ' Removing "1" from "1O11" leaves "11", so ids are matched whole, not as substrings.
        Assert.Equal("/Default.aspx?weather=11", Toggle("weather=1O11", "1"))
    End Sub
End Class
