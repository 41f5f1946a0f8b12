Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>The Weather and Search controls on their example page, served by ./start.sh.</summary>
Public Class WeatherPageTests
    Private ReadOnly Browser As New Browser

    ''' <summary>What the page shows under the heading that starts so.</summary>
    Private Function Control(ByVal heading As String) As String
        ' The heading may be followed by any text up to its closing h3 tag. The section ends at
        ' the next h3 or at the form's end, so each control's markup is read apart from the other.
        Return Browser.Section(heading & "[^<]*</h3>", "<h3>|</form>")
    End Function

    <Fact>
    Public Sub Weather_ShowsTodaysConditionsTranslatedThroughEnUs()
        Browser.Open("/weather/Default.aspx")
        Dim today As String = Control("Postback mode")
        Assert.Contains("Central Park, NY", today)
        Assert.Contains("41°F", today)
        Assert.Contains("Partly Cloudy", today)
        ' Only the full wording may appear, never the shorter form.
        Assert.DoesNotContain("P Cloudy", today)
        Assert.Contains("30.12 in Rising", today)
        Assert.Contains("Feels like", today)
        Assert.Contains("Local Time", today)
        Assert.DoesNotContain("WeatherExtended", today)
    End Sub

    <Fact>
    Public Sub Weather_PostbackSwitchGoesToExtendedAndBack()
        Browser.Open("/weather/Default.aspx")
        Browser.PostBack("today", "switch")
        Dim extended As String = Control("Postback mode")
        Assert.Contains("WeatherExtended", extended)
        Assert.DoesNotContain("WeatherToday", extended)
        ' The extended view starts with tomorrow's weekday name in invariant culture. A run on a
        ' Monday expects "Tuesday".
        Assert.Contains(DateTime.Today.AddDays(1).ToString("dddd", Globalization.CultureInfo.InvariantCulture), extended)
        Assert.Contains(">Back to today</a>", extended)
        ' Switching is per control, so the query-string control stays on today.
        Assert.Contains("WeatherToday", Control("Query-string mode"))

        Browser.PostBack("today", "switch")
        Assert.Contains("WeatherToday", Control("Postback mode"))
        Assert.Contains(">Extended forecast</a>", Control("Postback mode"))
    End Sub

    <Fact>
    Public Sub Weather_QueryStringLinkTogglesTheControlsId()
        Browser.Open("/weather/Default.aspx?a=1")
        ' The link keeps the existing query and adds the control's id, "weather=paris". The back
        ' link removes that pair but leaves the trailing "&".
        Assert.Contains("href=""/weather/Default.aspx?a=1&weather=paris"">Extended forecast</a>", Control("Query-string mode"))

        Browser.Open("/weather/Default.aspx?a=1&weather=paris")
        Dim paris As String = Control("Query-string mode")
        Assert.Contains("WeatherExtended", paris)
        Assert.Contains("href=""/weather/Default.aspx?a=1&"">Back to today</a>", paris)
        Assert.Contains("WeatherToday", Control("Postback mode"))
    End Sub

    <Fact>
    Public Sub Weather_CelsiusAsksTheServiceForMetricFigures()
        Browser.Open("/weather/Default.aspx")
        Dim paris As String = Control("Query-string mode")
        ' The query-string control reports Celsius, and its wind and visibility are given in km/h
        ' and km.
        Assert.Contains("10°C", paris)
        Assert.Contains("SW at 24 km/h", paris)
        Assert.Contains("10 km", paris)
    End Sub

    <Fact>
    Public Sub Weather_ShowsTheServicesErrorForAnUnknownLocation()
        ' The page is written into the site on each run. It holds one Weather control with
        ' location XXXX0000.
        File.WriteAllText(Path.Combine(Browser.Sites, "weather", "Unknown.aspx"),
            "<%@ Page %>" & vbLf & "<%@ Register TagPrefix=""ixmera"" Namespace=""IxmeRa.Weather"" Assembly=""IxmeRaWeather"" %>" & vbLf &
            "<form runat=""server""><ixmera:Weather id=""nowhere"" runat=""server"" WeatherLocation=""XXXX0000"" /></form>" & vbLf)
        Browser.Open("/weather/Unknown.aspx")
        Assert.Contains("<div class=""WeatherError"">Invalid location provided.</div>", Browser.Html)
    End Sub

    Private Sub Look(ByVal text As String)
        Browser.Open("/weather/Default.aspx")
        ' Each search starts from a freshly opened page, then posts the Search control's lookup
        ' button with the text in its tSearch field.
        Browser.PostBack("search$lookup", "", New Dictionary(Of String, String) From {{"search$tSearch", text}})
    End Sub

    <Fact>
    Public Sub Search_OneMatchIsSelected()
        Look("paris")
        Assert.Contains("<b>Paris, France</b> is selected.", Browser.Html)
        Assert.Contains("value=""FRXX0076""", Browser.Html)
    End Sub

    <Fact>
    Public Sub Search_SeveralMatchesListInAGridWhoseSelectPicksOne()
        Look("new")
        Assert.Contains("2 locations found, select one:", Browser.Html)
        ' Each match captures a row's postback target, its location code and its name. The quotes
        ' are HTML-encoded as &#39;, and Singleline lets .*? cross line breaks between the link
        ' and the cells.
        Dim rows As MatchCollection = Regex.Matches(Browser.Html, "__doPostBack\(&#39;(search\$locations\$[^&]+)&#39;.*?<td>([A-Z0-9]+)</td><td>([^<]+)</td>", RegexOptions.Singleline)
        Assert.Equal(2, rows.Count)
        Assert.Equal("Newark, NJ", rows(1).Groups(3).Value)

        ' Posting the second row's own target selects Newark, after which the grid is no longer
        ' rendered.
        Browser.PostBack(rows(1).Groups(1).Value)
        Assert.Contains("Newark, NJ is selected.", Browser.Html)
        Assert.Contains("value=""USNJ0355""", Browser.Html)
        Assert.DoesNotContain("search_locations", Browser.Html)
    End Sub

    <Fact>
    Public Sub Search_NoMatchSaysSo()
        Look("atlantis")
        Assert.Contains("<font class=""NormalRed""><br/>No location was found.</font>", Browser.Html)
    End Sub
End Class
