' Renders a weather report as an ASP.NET server control. Each render fetches an XML weather
' document through Functions.GetWeatherDocument, transforms it with one of three XSLT files chosen
' from WeatherStyle and HyperLinkMode, and writes the HTML followed by an optional link that
' switches between the Today and Extended styles. Settings live in ViewState under keys prefixed
' with the control ID, so they survive postbacks. A click returns either as a postback with
' argument "switch", handled by RaisePostBackEvent before rendering, or as a "weather" query
' string value that CurrentStylesheet matches against UniqueIdentifier.
Imports IxmeRa.Weather.Common.Enums
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Xsl
Imports IxmeRa.Controls.Helpers
Imports IxmeRa.Weather.Common
Imports IxmeRa.Controls.Helpers.Exceptions
Imports System.Web
Imports System.Web.UI

#Region "Delegates"

#End Region


#Region "Classes"

#Region "Events"

#End Region

#Region "Enums"
Namespace Common.Enums
    ' Where the module and the control name one thing twice, both names share one value.
    Public Enum Unit
        US = 0
        Celsius = 1
        ''' <summary>
        ''' Metric is an alias, so Unit.Metric and Unit.Celsius compare equal and a Select Case on
        ''' one matches the other.
        ''' </summary>
        Metric = Celsius
    End Enum

    ''' <summary>
    ''' There are only five distinct values, 0 to 4. The last four names are aliases: Both is Today
    ''' (3), ExtendedOnly is OnlyExtended (2), TodayOnly is OnlyToday (4) and None is
    ''' TodayWithExtended (0), so every Select Case on Style handles an alias through its base name.
    ''' </summary>
    Public Enum Style
        TodayWithExtended = 0
        Extended = 1
        OnlyExtended = 2
        Today = 3
        OnlyToday = 4
        Both = Today
        ExtendedOnly = OnlyExtended
        TodayOnly = OnlyToday
        None = TodayWithExtended
    End Enum

    ''' <summary>
    ''' StationName, Placename and None alias Actual, Closest and Hide. TransformArguments turns
    ''' each of the three values into a fixed string for the stylesheet's location parameter.
    ''' </summary>
    Public Enum Title
        Actual = 0
        Closest = 1
        Hide = 2
        StationName = Actual
        Placename = Closest
        None = Hide
    End Enum

    ''' <summary>
    ''' Decides how RenderTheWeather emits the switch link and how CurrentStylesheet reads a click:
    ''' through a postback event or through the "weather" query string value.
    ''' </summary>
    Public Enum HyperLinkMode
        Postback = 0
        QueryString = 1
        Ajax = 2
    End Enum
End Namespace

#End Region

#End Region

#Region "Interfaces"

#End Region


#Region "Classes"

''' <summary>
''' The designer replaces {0} with the tag prefix registered for the assembly when the control is
''' dropped on a page.
''' </summary>
<ToolboxData("<{0}:Weather runat=server></{0}:Weather>")> _
<DefaultProperty("ID")> _
Public Class Weather
    Inherits Control
    Implements IPostBackEventHandler

#Region "Control Properties"

#Region "Variables"

    ' During design mode, the control does not have access to the HttpContext.Current
    ' so we check the condition for certain properties and methods
    Private IsDesignMode As Boolean = False
    ''' <summary>
    ''' Whenever a request context exists, OnInit overwrites this with the request's trace setting,
    ''' so trace output follows the page's Trace switch.
    ''' </summary>
    Private IsTraceActive As Boolean = True

    ''' <summary>
    ''' Text is held only in this field and not in ViewState, unlike the weather settings, so a
    ''' value set in code is gone on the next postback unless it is set again.
    ''' </summary>
    Private _text As String
    Private _location As String
    Private _locale As Integer
    Private _length As Integer
    Private _unit As String
    Private _style As String
#End Region

    <Category("Appearance")> _
    <Bindable(True)> _
    <DefaultValue("")> _
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property

    Public Property WeatherLocation() As String
        Get
            ' Stored under "<ID>:location". With nothing stored, the fixed default string is
            ' returned.
            Dim _viewstate As String = GetViewState("location", "USNY1434")
            Return _viewstate
        End Get
        Set(ByVal Value As String)
            SetViewState("location", Value)
        End Set
    End Property

    <Bindable(True)> _
    <Category("Weather Settings")> _
    <DefaultValue(5)> _
    Public Property WeatherLanguage() As String
        Get
            Dim _viewstate As String = GetViewState("lang", "en-US")
            Return _viewstate
        End Get
        Set(ByVal Value As String)
            SetViewState("lang", Value)
        End Set
    End Property

    <Category("Weather Settings")> _
    <Bindable(True)> _
    <DefaultValue(5)> _
    Public Property WeatherLength() As Integer
        Get
            ' ViewState holds the number as text because SetViewState takes a String, and the
            ' assignment converts it back. With nothing stored, the default 5 becomes "5" and then
            ' 5 again.
            Dim _viewstate As Integer = GetViewState("length", 5)
            Return _viewstate
        End Get
        Set(ByVal Value As Integer)
            SetViewState("length", Value)
        End Set
    End Property

    <Category("Weather Settings")> _
    <Bindable(True)> _
    <DefaultValue(0)> _
    Public Property WeatherUnit() As Unit
        Get
            Return _unit
        End Get
        Set(ByVal Value As Unit)
            _unit = Value
        End Set
    End Property

    <DefaultValue(0)> _
    <Category("Weather Settings")> _
    <Bindable(True)> _
    Public Property WeatherStyle() As Style
        Get
            ' Enum values pass through ViewState as their numeric text, and the getter
            ' converts them back. With nothing stored, the style is TodayWithExtended.
            Dim _viewstate As Style = GetViewState("style", Style.TodayWithExtended)
            Return _viewstate
        End Get
        Set(ByVal value As Style)
            SetViewState("style", value)
        End Set
    End Property

    <DefaultValue(True)> _
    <Category("Weather Settings")> _
    <Bindable(True)> _
    Public Property WeatherTodayDetails() As Boolean
        Get
            ' Booleans round trip as "True" or "False" text. The implicit conversion back to
            ' Boolean is what lets the default "True" work.
            Dim _viewstate As Boolean = GetViewState("details", "True")
            Return _viewstate
        End Get
        Set(ByVal value As Boolean)
            SetViewState("details", value)
        End Set
    End Property

    <DefaultValue("64x64")> _
    <Category("Weather Settings")> _
    <Bindable(True)> _
    Public Property IconSizeLarge() As String
        Get
            Dim _viewstate As String = GetViewState("l:icon", "64x64")
            Return _viewstate
        End Get
        Set(ByVal Value As String)
            SetViewState("l:icon", Value)
        End Set
    End Property

    <DefaultValue("64x64")> _
    <Category("Weather Settings")> _
    <Bindable(True)> _
    Public Property IconSizeSmall() As String
        Get
            Dim _viewstate As String = GetViewState("s:icon", "64x64")
            Return _viewstate
        End Get
        Set(ByVal Value As String)
            SetViewState("s:icon", Value)
        End Set
    End Property

    <DefaultValue(True)> _
    <Category("Weather Settings")> _
    <Bindable(True)> _
    Public Property Title() As Title
        Get
            ' Defaults to Closest (1), so TransformArguments passes "dnam" as the location
            ' parameter unless another title is set.
            Dim _viewstate As Title = GetViewState("title", Title.Closest)
            Return _viewstate
        End Get
        Set(ByVal Value As Title)
            SetViewState("title", Value)
        End Set
    End Property

    <Bindable(True)> _
    <DefaultValue(0)> _
    <Category("Weather Settings")> _
    Public Property HyperLinkMode() As HyperLinkMode
        Get
            ' With the default Postback, the switch link posts back to RaisePostBackEvent and does
            ' not change the query string.
            Dim _viewstate As HyperLinkMode = GetViewState("linkmode", HyperLinkMode.Postback)
            Return _viewstate
        End Get
        Set(ByVal Value As HyperLinkMode)
            SetViewState("linkmode", Value)
        End Set
    End Property

    <Category("Weather Settings")> _
    <Bindable(True)> _
    <DefaultValue(False)> _
    Public Property Timestamp() As Boolean
        Get
            Dim _viewstate As Boolean = GetViewState("time", "False")
            Return _viewstate
        End Get
        Set(ByVal Value As Boolean)
            SetViewState("time", Value)
        End Set
    End Property

    <Bindable(True)> _
    <DefaultValue("")> _
    <Category("Weather Settings")> _
    Public Property UniqueIdentifier() As String
        Get
            ' Falls back to the control ID. The value is the cache key in GetWeatherString and the
            ' token looked for in the "weather" query string, so two controls given the same
            ' identifier share both.
            Dim _viewstate As String = GetViewState("uid", Me.ID)
            Return _viewstate
        End Get
        Set(ByVal Value As String)
            ' acts like cacheid
            SetViewState("uid", Value)
        End Set
    End Property

    <DefaultValue("")> _
    <Bindable(True)> _
    <Category("Network Proxy Settings")> _
    Public Property ProxyServer() As String
        Get
            Dim _viewstate As String = GetViewState("ps", String.Empty)
            Return _viewstate
        End Get
        Set(ByVal Value As String)
            SetViewState("ps", Value)
        End Set
    End Property

    <Category("Network Proxy Settings")> _
    <Bindable(True)> _
    <DefaultValue("")> _
    Public Property ProxyPort() As Integer
        Get
            ' Returns -1 when no port was stored. The value is passed unchanged to
            ' Functions.GetWeatherDocument.
            Dim _viewstate As Integer = GetViewState("pp", -1)
            Return _viewstate
        End Get
        Set(ByVal Value As Integer)
            SetViewState("pp", Value)
        End Set
    End Property

    <DefaultValue("")> _
    <Category("Network Proxy Settings")> _
    <Bindable(True)> _
    Public Property ProxyUsername() As String
        Get
            Dim _viewstate As String = GetViewState("pu", String.Empty)
            Return _viewstate
        End Get
        Set(ByVal Value As String)
            SetViewState("pu", Value)
        End Set
    End Property

    <Category("Network Proxy Settings")> _
    <Bindable(True)> _
    <DefaultValue("")> _
    Public Property ProxyPassword() As String
        Get
            Dim _viewstate As String = GetViewState("pw", String.Empty)
            Return _viewstate
        End Get
        Set(ByVal Value As String)
            SetViewState("pw", Value)
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Picks the store from what the browser reports: cookies when Browser.Cookies is True,
    ''' otherwise this control's ViewState. Both stores prefix the key with the control ID, e.g. ID
    ''' "w1" and key "style" give "w1:style".
    ''' </summary>
    Public Sub SetValue(ByVal Key As String, ByVal Value As String)
        If Context.Request.Browser.Cookies = True Then
            SetCookie(Key, Value)
        Else
            SetViewState(Key, Value)
        End If
    End Sub

    ''' <summary>
    ''' Reads from the same store SetValue would pick for this browser, so a value is found again
    ''' only while the browser's reported cookie support stays the same.
    ''' </summary>
    Public Function GetValue(ByVal Key As String, ByVal DefaultValue As String) As String

        If Context.Request.Browser.Cookies = True Then
            Return GetCookie(Key, DefaultValue)
        Else
            Return GetViewState(Key, DefaultValue)
        End If
    End Function

    Private Sub SetCookie(ByVal Key As String, ByVal Value As String)
        ' The cookie name carries the control ID, so several controls on one page keep separate
        ' cookies.
        Dim CookieKey As String = String.Format("{0}:{1}", Me.ID, Key)

        If Context.Request.Browser.Cookies = True Then
            If Not Context.Request.Cookies(CookieKey) Is Nothing Then
                Context.Response.Cookies.Remove(CookieKey)
                Context.Response.Cookies(CookieKey).Value = Value
            Else
                Context.Response.Cookies(CookieKey).Value = Value
            End If
        End If
    End Sub

    Private Function GetCookie(ByVal Key As String, ByVal DefaultValue As String) As String
        Dim CookieKey As String = String.Format("{0}:{1}", Me.ID, Key)

        If Context.Request.Browser.Cookies = True Then
            If Not Context.Request.Cookies(CookieKey) Is Nothing Then
                Return Context.Request.Cookies(CookieKey).Value
            Else
                Return DefaultValue
            End If
        End If

    End Function

    Private Sub SetViewState(ByVal Key As String, ByVal Value As String)
        ' Because the key includes the control ID, a value set before the ID changes is no longer
        ' found afterwards.
        Key = Me.ID + ":" + Key
        ' Uses Add for a new key and the indexer for an existing one. The value is always stored
        ' as a String, whatever type the calling property passed.
        If ViewState(Key) Is Nothing Then
            ViewState.Add(Key, Value)
        Else
            ViewState(Key) = Value
        End If
    End Sub

    Private Function GetViewState(ByVal Key As String, ByVal DefaultValue As String) As String
        Key = Me.ID + ":" + Key
        If ViewState(Key) Is Nothing Then
            Return DefaultValue
        Else
            ' ToString returns the stored text, which the property getters convert back to
            ' Integer, Boolean or an enum.
            Return ViewState(Key).ToString
        End If
    End Function

    Private Function GetWeatherString(ByVal Language As String, ByVal ProxyServer As String, ByVal ProxyPort As Integer, ByVal ProxyUsername As String, ByVal ProxyPassword As String) As String
        Dim xDocument As XmlDocument
        Dim xsl As XslTransform

        If IsTraceActive Then
            HttpContext.Current.Trace.Warn("Language: " + Language)
        End If

        Dim writer As New System.IO.StringWriter
        xsl = New XslTransform
        ' The arguments are built before the document is fetched. All their localized labels use
        ' WeatherLanguage, not the Language parameter.
        Dim TransformArguments As XsltArgumentList = Me.TransformArguments()

        xDocument = Functions.GetWeatherDocument(Me.WeatherLocation, Me.WeatherLength, Me.WeatherUnit, Language, ProxyServer, ProxyPort, ProxyUsername, ProxyPassword)
        ' CurrentStylesheet can change WeatherStyle while choosing the file in QueryString mode.
        ' RenderTheWeather reads WeatherStyle only after this call, so its switch link matches the
        ' layout just loaded.
        xsl.Load(Me.CurrentStylesheet)
        xsl.Transform(xDocument, TransformArguments, writer, Nothing)

        ' StringWriter is UTF-16, so the transform output starts with a utf-16 XML declaration,
        ' which is stripped before caching and returning. The entry expires 15 minutes after
        ' insertion, with no sliding expiration, and replaces any earlier entry under the same
        ' identifier.
        Context.Cache.Insert(Me.UniqueIdentifier, writer.ToString.Replace("<?xml version=""1.0"" encoding=""utf-16""?>", String.Empty), Nothing, DateAndTime.Now.AddMinutes(15), TimeSpan.Zero)

        Return writer.ToString.Replace("<?xml version=""1.0"" encoding=""utf-16""?>", String.Empty)
    End Function

    Private Function GetWeatherString(ByVal Language As String) As String
        ' Performs the same fetch without a proxy: empty server and credentials, and port 0.
        Return GetWeatherString(Language, String.Empty, 0, String.Empty, String.Empty)
    End Function
    Private Function TransformArguments() As XsltArgumentList
        Dim Args As New XsltArgumentList

        ' ResolveUrl resolves "images" against the control's folder, giving the stylesheet a root
        ' for icon paths.
        Args.AddParam("imgroot", String.Empty, ResolveUrl("images"))
        Args.AddParam("showdetails", String.Empty, Me.WeatherTodayDetails)
        Args.AddParam("and", String.Empty, Localization.GetString("xsl.And", Me.WeatherLanguage))
        Args.AddParam("at", String.Empty, Localization.GetString("xsl.At", Me.WeatherLanguage))
        Args.AddParam("daylight", String.Empty, Localization.GetString("xsl.Daylight", Me.WeatherLanguage))

        ' Each defined Title value, aliases included, maps to one of three location strings. A
        ' stored number outside 0 to 2 adds no location parameter.
        Select Case Me.Title
            Case Title.Actual
                Args.AddParam("location", String.Empty, "obst")
            Case Title.Closest
                Args.AddParam("location", String.Empty, "dnam")
            Case Title.Hide
                Args.AddParam("location", String.Empty, "hide")
        End Select

        Args.AddParam("feelslike", String.Empty, Localization.GetString("xsl.FeelsLike", Me.WeatherLanguage))
        Args.AddParam("uv", String.Empty, Localization.GetString("xsl.UV", Me.WeatherLanguage))
        Args.AddParam("dewpoint", String.Empty, Localization.GetString("xsl.DewPoint", Me.WeatherLanguage))
        Args.AddParam("humidity", String.Empty, Localization.GetString("xsl.Humidity", Me.WeatherLanguage))
        Args.AddParam("visibility", String.Empty, Localization.GetString("xsl.Visibility", Me.WeatherLanguage))
        Args.AddParam("pressure", String.Empty, Localization.GetString("xsl.Pressure", Me.WeatherLanguage))
        Args.AddParam("wind", String.Empty, Localization.GetString("xsl.Wind", Me.WeatherLanguage))
        Args.AddParam("extended", String.Empty, Localization.GetString("xsl.Extended", Me.WeatherLanguage))
        Args.AddParam("iconlarge", String.Empty, Me.IconSizeLarge)
        Args.AddParam("iconsmall", String.Empty, Me.IconSizeSmall)

        Args.AddParam("timestamp", String.Empty, Me.Timestamp)

        Return Args
    End Function

    Private Function CurrentStylesheet() As String
        ' We process our control postback here and check for which style to use, then we load the wanted style
        If (Me.HyperLinkMode = HyperLinkMode.QueryString) Then
            ' A "weather" value means a switch link was followed. The IndexOf test accepts the
            ' click for this control when UniqueIdentifier occurs anywhere in the value.
            If Not Context.Request.QueryString.Item("weather") Is Nothing Then
                If Context.Request.QueryString.Item("weather").IndexOf(Me.UniqueIdentifier) = -1 Then
                    ' query string contains an id we are not working with
                    Select Case Me.WeatherStyle
                        Case Style.Extended
                            Return Context.Server.MapPath(ResolveUrl("xslt\onlyExtended.xsl"))
                        Case Style.OnlyExtended
                            Return Context.Server.MapPath(ResolveUrl("xslt\onlyExtended.xsl"))
                        Case Style.TodayWithExtended
                            Return Context.Server.MapPath(ResolveUrl("xslt\withExtended.xsl"))
                        Case Style.Today
                            Return Context.Server.MapPath(ResolveUrl("xslt\onlyToday.xsl"))
                        Case Style.OnlyToday
                            Return Context.Server.MapPath(ResolveUrl("xslt\onlyToday.xsl"))
                        ' A stored number outside 0 to 4 is reset to Today and persisted, so later
                        ' requests map straight to the Today stylesheet.
                        Case Else
                            Me.WeatherStyle = Style.Today
                            Return Context.Server.MapPath(ResolveUrl("xslt\onlyToday.xsl"))
                    End Select
                Else
                    ' our current control has the ID of the querystring variable - so we know this is a click we can use
                    Me.WeatherStyle = Style.Extended
                    ' Setting Extended here is what makes RenderTheWeather show the Back link text
                    ' afterwards.
                    Return Context.Server.MapPath(ResolveUrl("xslt\onlyExtended.xsl"))
                End If
            Else
                ' querystring has no items so this might be first run
                ' do nothing here as nothing was clicked
                Select Case Me.WeatherStyle
                    Case Style.Extended
                        Return Context.Server.MapPath(ResolveUrl("xslt\onlyExtended.xsl"))
                    Case Style.OnlyExtended
                        Return Context.Server.MapPath(ResolveUrl("xslt\onlyExtended.xsl"))
                    Case Style.TodayWithExtended
                        Return Context.Server.MapPath(ResolveUrl("xslt\withExtended.xsl"))
                    Case Style.Today
                        Return Context.Server.MapPath(ResolveUrl("xslt\onlyToday.xsl"))
                    Case Style.OnlyToday
                        Return Context.Server.MapPath(ResolveUrl("xslt\onlyToday.xsl"))
                End Select
            End If
        ElseIf Me.HyperLinkMode = HyperLinkMode.Postback Then
            ' When the library's Null.IsNull check does not report the style as null, the stored
            ' style picks the file, using the same mapping as the QueryString branch.
            If Not IxmeRa.Controls.Helpers.Common.Null.IsNull(Me.WeatherStyle) Then
                ' a weatherstyle has been selected and postback processed - so just load our style
                Select Case Me.WeatherStyle
                    Case Style.Extended
                        Return Context.Server.MapPath(ResolveUrl("xslt\onlyExtended.xsl"))
                    Case Style.OnlyExtended
                        Return Context.Server.MapPath(ResolveUrl("xslt\onlyExtended.xsl"))
                    Case Style.TodayWithExtended
                        Return Context.Server.MapPath(ResolveUrl("xslt\withExtended.xsl"))
                    Case Style.Today
                        Return Context.Server.MapPath(ResolveUrl("xslt\onlyToday.xsl"))
                    Case Style.OnlyToday
                        Return Context.Server.MapPath(ResolveUrl("xslt\onlyToday.xsl"))
                End Select
            Else
                If IsTraceActive Then
                    HttpContext.Current.Trace.Warn("CurrentStylesheet: No Weather Style!!!")
                End If

                ' With no style, the combined today-and-extended layout is used, the same file the
                ' TodayWithExtended default maps to.
                Return Context.Server.MapPath(ResolveUrl("xslt\withExtended.xsl"))
            End If
        End If
    End Function

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' No request context means the designer is hosting the control.
        IsDesignMode = HttpContext.Current Is Nothing

        If Me.IsDesignMode = False Then
            IsTraceActive = HttpContext.Current.Trace.IsEnabled
        End If

        ' RegisterClientScriptBlock keys each block by name, so the two blocks are emitted once
        ' per page even with several Weather controls.
        Page.RegisterClientScriptBlock("ixmera", "<!--[ Weather Control created by IxmeRa - 2009 - ixmera.example ]-->")
        ' The IE conditional comment loads pngfix.js, resolved against the control's folder, only
        ' in Internet Explorer versions below 7.
        Page.RegisterClientScriptBlock("pngfix", String.Format("<!--[if lt IE 7.]><script defer type=""text/javascript"" src=""{0}""></script><![endif]-->", ResolveUrl("pngfix.js")))
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Try
            Me.RenderTheWeather(writer)
        Catch ex As MissingFiles
            ' If the failing language was already en-US there is nothing to fall back to, so the
            ' error text is written into the page. ToLower makes the comparison case-insensitive.
            If Me.WeatherLanguage.ToLower = "en-us" Then
                writer.Write(String.Format("{0}<hr>{1}<hr>{2}", ex.Message, ex.InnerException, ex.ToString))
            Else
                ' The fallback language is written to ViewState, so later postbacks also render in
                ' en-US. If this single retry fails, its exception leaves Render.
                Me.WeatherLanguage = "en-US"
                Me.RenderTheWeather(writer)
            End If
        Catch ex As IO.DirectoryNotFoundException
            ' Because it is thrown from a Catch block, this MissingFiles is not handled by the
            ' sibling Catch above and propagates to the page.
            Throw New MissingFiles("xsl template directory seems to be missing!")
        End Try
    End Sub

    Private Sub RenderTheWeather(ByVal writer As HtmlTextWriter)
        writer.Write(Me.GetWeatherString(Me.WeatherLanguage, Me.ProxyServer, Me.ProxyPort, Me.ProxyUsername, Me.ProxyPassword))

        If Me.IsTraceActive Then
            ' The & operator turns the style into its number, e.g. "w1 3" for Today on a control
            ' with ID "w1".
            HttpContext.Current.Trace.Write(Me.UniqueIdentifier + " " & Me.WeatherStyle)
        End If

        Dim sTxtSwitch As String = String.Empty
        ' Only Extended and Today get link text: Extended offers Back and Today offers Extended.
        ' TodayWithExtended, OnlyExtended, OnlyToday and their aliases leave the text empty, so no
        ' link is written.
        Select Case Me.WeatherStyle
            Case Common.Enums.Style.Extended : sTxtSwitch = Localization.GetString("Switch.Back.Text", WeatherLanguage)
            Case Common.Enums.Style.Today : sTxtSwitch = Localization.GetString("Switch.Extended.Text", WeatherLanguage)
        End Select


        Select Case Me.HyperLinkMode
            Case Common.Enums.HyperLinkMode.Postback
                ' GetPostBackEventReference yields a client script call that posts back to this
                ' control with argument "switch", which RaisePostBackEvent then toggles.
                If sTxtSwitch.Length > 0 Then
                    ' This is where we produce our control
                    writer.Write(String.Format("<br/><a class=""WeatherButton"" href=""javascript:{0}"">{1}</a>", Page.GetPostBackEventReference(Me, "switch"), sTxtSwitch))
                End If
            Case Common.Enums.HyperLinkMode.QueryString
                If sTxtSwitch.Length > 0 Then
                    ' Functions.BuildQuerystringUrl receives the request and UniqueIdentifier. On
                    ' the next request, CurrentStylesheet switches to Extended when the "weather"
                    ' query value contains that identifier.
                    writer.Write(String.Format("<br/><a class=""WeatherButton"" href=""{0}"">{1}</a>", Functions.BuildQuerystringUrl(Context.Request, UniqueIdentifier), sTxtSwitch))
                End If
            Case Common.Enums.HyperLinkMode.Ajax
        End Select

        writer.Write("<br/><br/>")
    End Sub

    Private Sub Switch_Click(ByVal Sender As Object, ByVal E As EventArgs)
        If Me.IsTraceActive Then
            HttpContext.Current.Trace.Write("Start: Switch_Click()")
        End If

        Dim objControl As Object
        Dim objSwitchControl As Object

        objControl = FindControl("weather")
        If Not objControl Is Nothing Then
            objSwitchControl = FindControl("switch")
            If Not objSwitchControl Is Nothing Then
                Dim objSwitchLink As WebControls.LinkButton = CType(objSwitchControl, WebControls.LinkButton)
                WeatherStyle = objSwitchLink.CommandName ' collect the current weatherstyle
                Dim sCommand As String = objSwitchLink.CommandName

                ' collect the current command from our control (from where we know which one we are working on)
                Select Case sCommand
                    Case "e" ' extended
                        ' we are moving from Extended -> Today style, so set the command for the next time
                        objSwitchLink.CommandName = "t"
                        objSwitchLink.Text = Localization.GetString("Switch.Back.Text", Me.WeatherLanguage)
                        RaiseEvent LoadedExtended()

                    Case "t" ' today
                        ' we are moving from Today -> Extended style, so set the command for the next time
                        objSwitchLink.CommandName = "e"
                        objSwitchLink.Text = Localization.GetString("Switch.Extended.Text", Me.WeatherLanguage)
                        RaiseEvent LoadedToday()
                End Select
                CType(objControl, LiteralControl).Text = Me.GetWeatherString(Me.WeatherLanguage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' ASP.NET calls this while handling postback events, before Render, so the style flipped here
    ''' is the one CurrentStylesheet and RenderTheWeather see in the same request.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
        If Me.IsTraceActive Then
            HttpContext.Current.Trace.Write("Start: RaisePostBackEvent()")
        End If

        If eventArgument = "switch" Then ' check which command is being sent here (only 1 may be called in our current configuration, may change in the future)

            If Me.IsTraceActive Then
                HttpContext.Current.Trace.Warn("args=switch")
            End If

            ' Only Today and Extended toggle: Today (3) becomes Extended (1) and the reverse.
            ' Other styles ignore the click, matching RenderTheWeather, which offers a link only
            ' for those two.
            Select Case Me.WeatherStyle
                Case Style.Today
                    Me.WeatherStyle = Style.Extended
                Case Style.Extended
                    Me.WeatherStyle = Style.Today
            End Select
        End If
    End Sub

    Public Event LoadedExtended()

    Public Event LoadedToday()

End Class

#End Region
