Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports IxmeRa.Weather
Imports System.Globalization

''' <summary>
''' The WeatherModule class provides the UI for displaying the Weather
''' </summary>
''' <remarks>
''' </remarks>
Public MustInherit Class WeatherModule
    Inherits PortalModuleBase
    Implements IPortable

#Region "Private Members"

    Protected WithEvents w As IxmeRa.Weather.Weather
    Protected WithEvents s As IxmeRa.Weather.Search
    Private designerPlaceholderDeclaration As System.Object
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Assign configuration settings from ModuleSettings to control properties
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BuildWeatherControl()

        ' A location stored in the profile or cookie wins over the configured station. It is
        ' only read when a station is configured.
        If Settings.Contains("WeatherStation") Then

            '  If there's a cookie with a station chosen, use that value over the module settings. This allows the chosen value to persist between session
            w.WeatherLocation = GetCookie("WeatherLocation", Settings.Item("WeatherStation").ToString)

        End If

        ' A non-numeric length is skipped, so the control keeps its own default.
        If Settings.Contains("ExtForecastLength") AndAlso IsNumeric(Settings.Item("ExtForecastLength").ToString) Then
            w.WeatherLength = Integer.Parse(Settings.Item("ExtForecastLength").ToString)
        End If

        ' Override the location if per user behaviors have been turned on
        If Settings.Contains("PerUser") AndAlso CBool(Settings.Item("PerUser")) Then
            ' Anonymous visitors have a UserId of -1, so only logged-in users get the
            ' postal-code override.
            If UserInfo IsNot Nothing AndAlso UserId > -1 Then
                If Not Null.IsNull(UserInfo.Profile.PostalCode) Then
                    w.WeatherLocation = UserInfo.Profile.PostalCode
                End If
            End If
        End If

        ' Change the unit of measure (US/Metric) if the setting has been changed
        If Settings.Contains("Unit") Then
            ' Units are matched case-insensitively. Any other value leaves the control's unit
            ' unchanged.
            Select Case Settings("Unit").ToString.ToLower
                Case "f"
                    w.WeatherUnit = Common.Enums.Unit.US
                Case "c"
                    w.WeatherUnit = Common.Enums.Unit.Metric
            End Select
        End If

        ' Show the user location control if desired
        If Settings.Contains("UserInput") AndAlso CBool(Settings.Item("UserInput")) Then
            ' CBool throws on a non-boolean setting. Otherwise the search box shows only when
            ' UserInput is true.
            s.Visible = True
        Else
            s.Visible = False
        End If

        ' If the user has chosen to put "today" someplace other then in the extended forecast, set that here.
        ' Only on the first request: on a postback the control's ViewState keeps the style its switch chose.
        If Not IsPostBack AndAlso Settings.Contains("SeparateForecast") AndAlso Boolean.Parse(Settings.Item("SeparateForecast").ToString) Then
            If Settings.Contains("SeparateOptions") Then
                Select Case Settings.Item("SeparateOptions").ToString.ToLower
                    Case "b"
                        w.WeatherStyle = Common.Enums.Style.Both
                    Case "e"
                        w.WeatherStyle = Common.Enums.Style.ExtendedOnly
                    Case "t"
                        w.WeatherStyle = Common.Enums.Style.TodayOnly
                    ' An unrecognised code turns off the separate today/extended layout.
                    Case Else
                        w.WeatherStyle = Common.Enums.Style.None
                End Select
                Trace.Warn(ModuleId & " " & Settings.Item("SeparateOptions").ToString.ToLower)
            End If
        End If

        If Settings.Contains("DetailedToday") Then
            w.WeatherTodayDetails = Boolean.Parse(Settings.Item("DetailedToday").ToString)
        End If

        ' Figuring out the "location name" displayed on the module
        If Settings.Contains("DisplayLocation") Then
            ' Any other value leaves the title mode unchanged.
            Select Case Settings.Item("DisplayLocation").ToString.ToLower
                Case "dnam"
                    w.Title = Common.Enums.Title.Placename
                Case "obst"
                    w.Title = Common.Enums.Title.StationName
                Case "none"
                    w.Title = Common.Enums.Title.None
            End Select
        End If

        ' Setting the Icon Sizes
        If Settings.Contains("IconLarge") Then
            w.IconSizeLarge = Settings.Item("IconLarge").ToString
        End If

        If Settings.Contains("IconSmall") Then
            w.IconSizeSmall = Settings.Item("IconSmall").ToString
        End If

    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Page_Load runs when the control is loaded
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' Ensure that the settings are set on the control in the Load event
    ''' </remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any parse error from the settings, such as Boolean.Parse on a value other than
        ' "True" or "False", is passed to the portal's module error handling instead of
        ' failing the page.
        Try
            BuildWeatherControl()
        Catch ex As Exception
            ProcessModuleLoadException(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Search events are raised after Load, so this overrides whatever BuildWeatherControl
    ''' chose for this request. It also stores the choice so later requests start from it.
    ''' </summary>
    Private Sub s_FoundLocation(ByVal LocationId As String) Handles s.FoundLocation
        w.WeatherLocation = LocationId
        SetCookie("WeatherLocation", LocationId)
    End Sub

#End Region

#Region "Hidden Code"

    ''' <summary>
    ''' Stores data in cookies (or profile database table if authenticated)
    ''' </summary>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub SetCookie(ByVal Key As String, ByVal Value As String)
        ' The control ID prefixes the key so that two instances of this module on one page
        ' keep separate values. For example, ID "ctl01" and key "WeatherLocation" give
        ' "ctl01:WeatherLocation". GetCookie must build the same format or stored values are
        ' never found.
        Dim KeyName As String = String.Format("{0}:{1}", ID, Key)
        ' Authenticated users keep the value in their profile rather than a cookie. GetCookie
        ' reads from the same place.
        If Request.IsAuthenticated Then
            UserInfo.Profile.SetProfileProperty(KeyName, Value)
        Else
            ' If the browser reports no cookie support, nothing is stored, and the choice
            ' lasts only for the current request.
            If Context.Request.Browser.Cookies Then
                If Context.Request.Cookies(KeyName) IsNot Nothing Then
                    Context.Response.Cookies.Remove(KeyName)
                    Context.Response.Cookies(KeyName).Value = Value
                Else
                    Context.Response.Cookies(KeyName).Value = Value
                End If
            End If
        End If
    End Sub

    Private Function GetCookie(ByVal Key As String, ByVal DefaultValue As String) As String
        Dim Values As String
        ' This must match the key format in SetCookie.
        Dim KeyName As String = String.Format("{0}:{1}", ID, Key)
        Dim Cookie As String

        If Request.IsAuthenticated() Then
            Cookie = UserInfo.Profile.GetPropertyValue(KeyName)
            ' An empty profile value falls back to the configured default.
            If Cookie.Length = 0 Then
                Values = DefaultValue
            Else
                Values = Cookie
            End If
        Else
            If Context.Request.Browser.Cookies Then
                If Context.Request.Cookies(KeyName) IsNot Nothing Then
                    Values = Context.Request.Cookies(KeyName).Value
                Else
                    Values = DefaultValue
                End If
            Else
                ' No cookie to read: the configured default stands.
                Values = DefaultValue
            End If
        End If

        Return Values
    End Function

#Region " Optional Interfaces "

    Public Function ExportModule(ByVal ModuleID As Integer) As String Implements IPortable.ExportModule
        Return Nothing

    End Function

    Public Sub ImportModule(ByVal ModuleID As Integer, ByVal Content As String, ByVal Version As String, ByVal UserID As Integer) Implements IPortable.ImportModule

    End Sub

#End Region

    ''' <summary>
    ''' Initialization of Control
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Page_Init runs when the control is initialized
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' Ensure any code -- specifically directly modifying the controls -- are initialized in the Init event
    ''' </remarks>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init

        InitializeComponent()
        ' Module IDs are unique, so each instance of the control gets its own identifier.
        w.UniqueIdentifier = ModuleId.ToString

        ' Set the default language
        Dim CultureCode As String = CultureInfo.CurrentCulture.ToString
        ' For logged-in users, a set preferred locale replaces the current culture. The same
        ' code goes to both the forecast and the search control.
        If Request.IsAuthenticated AndAlso Not Null.IsNull(UserInfo.Profile.PreferredLocale) Then
            CultureCode = UserInfo.Profile.PreferredLocale
        End If
        w.WeatherLanguage = CultureCode
        s.WeatherLanguage = CultureCode

        ' The mere presence of this query-string key, whatever its value, writes the culture
        ' values into the page.
        If Request.QueryString("debugweatherlang") IsNot Nothing Then
            Response.Write(String.Format("CurrentCulture:{0}<br/>PreferredLocale:{1}<br/>PortalDefault:{2}<br/>WeatherLocale:{3}", CultureInfo.CurrentCulture.ToString, UserInfo.Profile.PreferredLocale, PortalSettings.DefaultLanguage, w.WeatherLanguage))
        End If

        ' If the host has supplied proxy server values, configure those here
        If Globals.HostSettings("ProxyServer") IsNot Nothing Then w.ProxyServer = Globals.HostSettings("ProxyServer").ToString
        ' A non-numeric port is ignored rather than parsed.
        If Globals.HostSettings("ProxyPort") IsNot Nothing AndAlso IsNumeric(Globals.HostSettings("ProxyPort").ToString) Then w.ProxyPort = Integer.Parse(Globals.HostSettings("ProxyPort").ToString)
        If Globals.HostSettings("ProxyUsername") IsNot Nothing Then w.ProxyUsername = Globals.HostSettings("ProxyUsername").ToString
        If Globals.HostSettings("ProxyPassword") IsNot Nothing Then w.ProxyPassword = Globals.HostSettings("ProxyPassword").ToString
        ' The first instance to run stores its path application-wide. Later instances leave
        ' the cached entry as it is.
        If System.Web.HttpContext.Current.Cache.Item("w:Lang:Path") Is Nothing Then System.Web.HttpContext.Current.Cache.Insert("w:Lang:Path", ModulePath)
    End Sub

#End Region

End Class
