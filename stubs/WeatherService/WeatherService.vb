' Stand-in for the weather service that IxmeRa.Weather.Common.Functions calls: its location
' search and its local weather document, answered from the figures of locations.xml.
' Reached through the web.config proxy setting; run as: mono WeatherService.exe PORT
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Module WeatherService
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    Private Locations As XElement

    Sub Main(ByVal args As String())
        Locations = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "locations.xml"))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("weather service stand-in listening on port " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine(ex)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim document As XElement
        If request.Url.AbsolutePath = "/search/search" Then
            document = Search(If(request.QueryString("where"), String.Empty))
        ElseIf request.Url.AbsolutePath.StartsWith("/weather/local/") Then
            Dim location As String = Uri.UnescapeDataString(request.Url.AbsolutePath.Substring("/weather/local/".Length))
            document = Weather(location, Integer.Parse(request.QueryString("dayf")), request.QueryString("unit") = "m")
        Else
            context.Response.StatusCode = 404
            Return
        End If
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(document.ToString())
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>Each location whose name, id or postal code holds the text, case ignored.</summary>
    Private Function Search(ByVal text As String) As XElement
        Return <search ver="3.0">
                   <%= From l In Locations.Elements("location")
                       Where (l.@name & " " & l.@id & " " & l.@postal).ToLower().Contains(text.ToLower())
                       Select <loc id=<%= l.@id %> type="1"><%= l.@name %></loc> %>
               </search>
    End Function

    Private Function Weather(ByVal location As String, ByVal days As Integer, ByVal metric As Boolean) As XElement
        Dim l As XElement = (From x In Locations.Elements("location")
                             Where String.Equals(x.@id, location, StringComparison.OrdinalIgnoreCase) OrElse x.@postal = location).FirstOrDefault()
        If l Is Nothing Then
            Return <error><err type="2">Invalid location provided.</err></error>
        End If
        Dim cc As XElement = l.Element("cc")
        ' Days past the stored ones reuse them from the first again: with two stored days, dayf=5
        ' gives the figures of days 0, 1, 0, 1, 0. The real service gives each day its own
        ' forecast.
        Dim forecast As List(Of XElement) = l.Elements("day").ToList()
        Return <weather ver="2.0">
                   <head>
                       <locale>en_US</locale>
                       <ut><%= If(metric, "C", "F") %></ut>
                       <ud><%= If(metric, "km", "mi") %></ud>
                       <us><%= If(metric, "km/h", "mph") %></us>
                       <up><%= If(metric, "mb", "in") %></up>
                   </head>
                   <loc id=<%= l.@id %>>
                       <dnam><%= l.@name %></dnam>
                       <sunr><%= l.@sunr %></sunr>
                       <suns><%= l.@suns %></suns>
                   </loc>
                   <cc>
                       <lsup><%= Now.ToString("M/d/yy h:mm tt", Invariant) %> Local Time</lsup>
                       <obst><%= l.@station %></obst>
                       <tmp><%= Temperature(cc.@tmp, metric) %></tmp>
                       <flik><%= Temperature(cc.@flik, metric) %></flik>
                       <t><%= cc.@t %></t>
                       <icon><%= cc.@icon %></icon>
                       <bar><r><%= Convert(cc.@bar, metric, 33.8639, 1) %></r><d><%= cc.@bard %></d></bar>
                       <%= Wind(cc, metric) %>
                       <hmid><%= cc.@hmid %></hmid>
                       <vis><%= Convert(cc.@vis, metric, 1.609344, 1) %></vis>
                       <uv><i><%= cc.@uvi %></i><t><%= cc.@uvt %></t></uv>
                       <dewp><%= Temperature(cc.@dewp, metric) %></dewp>
                   </cc>
                   <dayf>
                       <%= From d In Enumerable.Range(0, days)
                           Let f = forecast(d Mod forecast.Count), day = Today.AddDays(d)
                           Select <day d=<%= d %> t=<%= day.ToString("dddd", Invariant) %> dt=<%= day.ToString("MMM d", Invariant) %>>
                                      <hi><%= Temperature(f.@hi, metric) %></hi>
                                      <low><%= Temperature(f.@low, metric) %></low>
                                      <sunr><%= l.@sunr %></sunr>
                                      <suns><%= l.@suns %></suns>
                                      <%= From p In f.Elements("part") Select
                                          <part p=<%= p.@p %>>
                                              <icon><%= p.@icon %></icon>
                                              <t><%= p.@t %></t>
                                              <%= Wind(p, metric) %>
                                              <ppcp><%= p.@ppcp %></ppcp>
                                              <hmid><%= p.@hmid %></hmid>
                                          </part> %>
                                  </day> %>
                   </dayf>
               </weather>
    End Function

    Private Function Wind(ByVal figures As XElement, ByVal metric As Boolean) As XElement
        Return <wind>
                   <s><%= Convert(figures.@wind, metric, 1.609344, 0) %></s>
                   <gust><%= Convert(figures.@gust, metric, 1.609344, 0) %></gust>
                   <d><%= figures.@windd %></d>
                   <t><%= figures.@windt %></t>
               </wind>
    End Function

    ''' <summary>Fahrenheit to Celsius when metric; text that is no number stays.</summary>
    Private Function Temperature(ByVal value As String, ByVal metric As Boolean) As String
        Dim f As Double
        If Not metric OrElse Not Double.TryParse(value, NumberStyles.Float, Invariant, f) Then Return value
        Return Math.Round((f - 32) * 5 / 9).ToString(Invariant)
    End Function

    ''' <summary>A US figure times factor when metric; text that is no number (calm, N/A) stays.</summary>
    Private Function Convert(ByVal value As String, ByVal metric As Boolean, ByVal factor As Double, ByVal digits As Integer) As String
        Dim figure As Double
        If Not metric OrElse Not Double.TryParse(value, NumberStyles.Float, Invariant, figure) Then Return value
        Return Math.Round(figure * factor, digits).ToString(Invariant)
    End Function
End Module
