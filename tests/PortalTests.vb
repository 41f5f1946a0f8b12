Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' WeatherModule in the stand-in portal served by ./start.sh. Each test writes the portal's
''' Portal.config with the module instances it needs.
''' </summary>
Public Class PortalTests
    Private ReadOnly Browser As New Browser
    Private Shared ReadOnly Portal As String = Path.Combine(Browser.Sites, "portal")

    ''' <summary>
    ''' Every call overwrites the whole Portal.config, so each test sees only the modules it passes
    ''' in. The four users share one portal whose default language is de-AT. alice is the only one
    ''' with a PostalCode. carol asks for de-DE and dave for fr-FR. proxyPort goes into the host's
    ''' ProxyPort setting, so a test can point weather requests at a port of its choosing.
    ''' </summary>
    Private Shared Sub Configure(ByVal modules As String, Optional ByVal proxyPort As String = "8089")
        File.WriteAllText(Path.Combine(Portal, "Portal.config"),
            "<portal defaultLanguage=""de-AT""><host><setting name=""ProxyServer"" value=""127.0.0.1""/>" &
            $"<setting name=""ProxyPort"" value=""{proxyPort}""/></host><users>" &
            "<user name=""alice"" password=""alice"" id=""2"" PostalCode=""07102"" PreferredLocale=""""/>" &
            "<user name=""bob"" password=""bob"" id=""3"" PostalCode="""" PreferredLocale=""""/>" &
            "<user name=""carol"" password=""carol"" id=""4"" PostalCode="""" PreferredLocale=""de-DE""/>" &
            "<user name=""dave"" password=""dave"" id=""5"" PostalCode="""" PreferredLocale=""fr-FR""/>" &
            "</users>" & modules & "</portal>")
    End Sub

    ''' <summary>A module instance; each setting is written "Name=Value".</summary>
    Private Shared Function ModuleOf(ByVal id As Integer, ByVal ParamArray settings As String()) As String
        ' Each setting is split on "=" and only the first two pieces are used, so a value must not
        ' itself contain "=", and a setting without one throws IndexOutOfRangeException. The
        ' controlId "m{id}" is the prefix that the postback names in Look and the tests are built
        ' from, for example "m1$w" and "m1$s$lookup".
        Return $"<module id=""{id}"" controlId=""m{id}"" src=""~/DesktopModules/IxmeRaWeather/WeatherModule.ascx"">" &
            String.Concat(settings.Select(Function(s) $"<setting name=""{s.Split("="c)(0)}"" value=""{s.Split("="c)(1)}""/>")) & "</module>"
    End Function

    ''' <summary>What the module instance with this id shows.</summary>
    Private Function Shown(ByVal id As Integer) As String
        ' The end pattern is a regex alternation, so a module's section stops at the next module's
        ' div or at the end of the form. Each call reads the browser's current page, so it
        ' reflects the latest Open or PostBack.
        Return Browser.Section($"<div class=""Module"" id=""Module{id}"">", "<div class=""Module""|</form>")
    End Function

    Private Sub SignIn(ByVal name As String, Optional ByVal browser As Browser = Nothing)
        ' When no browser is passed, the test's own Browser signs in, so a second Browser can hold
        ' a separate session.
        browser = If(browser, Me.Browser)
        browser.Open("/portal/Login.aspx")
        browser.PostBack("signin", "", New Dictionary(Of String, String) From {{"username", name}, {"password", name}})
    End Sub

    Private Sub Look(ByVal id As Integer, ByVal text As String)
        ' Posts the lookup button of module id with the search text in that module's tSearch
        ' field, both named under the "m{id}$s$" prefix.
        Browser.PostBack($"m{id}$s$lookup", "", New Dictionary(Of String, String) From {{$"m{id}$s$tSearch", text}})
    End Sub

    <Fact>
    Public Sub Settings_SeparateForecastAndLengthChooseTheView()
        ' Each module uses the same station and differs only in how the forecast is split, so any
        ' difference in output comes from SeparateForecast, SeparateOptions and ExtForecastLength.
        Configure(ModuleOf(1, "WeatherStation=USNY1434", "SeparateForecast=True", "SeparateOptions=b") &
                  ModuleOf(2, "WeatherStation=USNY1434", "SeparateForecast=True", "SeparateOptions=e", "ExtForecastLength=2") &
                  ModuleOf(3, "WeatherStation=USNY1434", "SeparateForecast=True", "SeparateOptions=t") &
                  ModuleOf(4, "WeatherStation=USNY1434", "SeparateForecast=True", "SeparateOptions=x") &
                  ModuleOf(5, "WeatherStation=USNY1434", "SeparateForecast=False", "SeparateOptions=e"))
        Browser.Open("/portal/Default.aspx")

        Assert.Contains("WeatherToday", Shown(1))
        Assert.DoesNotContain("WeatherExtended", Shown(1))
        Assert.Contains(">Extended forecast</a>", Shown(1))

        Assert.DoesNotContain("WeatherToday", Shown(2))
        ' ExtForecastLength=2 limits the extended view to two WeatherDay blocks. With option e,
        ' today's block and the switch button do not appear.
        Assert.Equal(2, Regex.Matches(Shown(2), "class=""WeatherDay""").Count)
        Assert.DoesNotContain("WeatherButton", Shown(2))

        Assert.Contains("WeatherToday", Shown(3))
        Assert.DoesNotContain("WeatherExtended", Shown(3))
        Assert.DoesNotContain("WeatherButton", Shown(3))

        ' Module 4 has an option other than b, e or t, and module 5 has SeparateForecast=False
        ' with e. Both show today plus five days with no button, so five is the length when
        ' ExtForecastLength is absent.
        For Each both As Integer In {4, 5}
            Assert.Contains("WeatherToday", Shown(both))
            Assert.Equal(5, Regex.Matches(Shown(both), "class=""WeatherDay""").Count)
            Assert.DoesNotContain("WeatherButton", Shown(both))
        Next

        ' Only module 1 offers the switch. Each "switch" postback toggles between the two views,
        ' so two postbacks return it to today.
        Browser.PostBack("m1$w", "switch")
        Assert.Contains("WeatherExtended", Shown(1))
        Assert.Contains(">Back to today</a>", Shown(1))

        Browser.PostBack("m1$w", "switch")
        Assert.Contains("WeatherToday", Shown(1))
        Assert.Contains(">Extended forecast</a>", Shown(1))
    End Sub

    <Fact>
    Public Sub Settings_SetUnitTitleIconsDetailsAndSearch()
        ' All three modules use one station. Unit, DisplayLocation, icon size, DetailedToday and
        ' UserInput differ, so each assertion below can be traced to one setting.
        Configure(ModuleOf(1, "WeatherStation=USNJ0355", "Unit=C", "DisplayLocation=obst", "IconLarge=32x32", "DetailedToday=False", "UserInput=True") &
                  ModuleOf(2, "WeatherStation=USNJ0355", "Unit=f", "DisplayLocation=dnam", "IconSmall=16x16", "DetailedToday=True", "UserInput=False") &
                  ModuleOf(3, "WeatherStation=USNJ0355", "DisplayLocation=none"))
        Browser.Open("/portal/Default.aspx")

        Assert.Contains("<div class=""WeatherTitle"">Newark Airport, NJ</div>", Shown(1))
        ' Unit=C gives Celsius. Module 2's lowercase "f" and module 3's missing Unit both give
        ' Fahrenheit.
        Assert.Contains("4°C", Shown(1))
        Assert.Contains("images/32x32/26.png", Shown(1))
        Assert.DoesNotContain("Feels like", Shown(1))
        Assert.Contains("m1$s$tSearch", Shown(1))

        Assert.Contains("<div class=""WeatherTitle"">Newark, NJ</div>", Shown(2))
        Assert.Contains("40°F", Shown(2))
        Assert.Contains("images/16x16/", Shown(2))
        ' Module 2 sets only IconSmall, so its large icon keeps the 64x64 folder while module 1's
        ' IconLarge moves it to 32x32.
        Assert.Contains("images/64x64/26.png", Shown(2))
        Assert.Contains("Feels like", Shown(2))
        Assert.DoesNotContain("$s$tSearch", Shown(2))

        ' DisplayLocation=none drops the title div altogether but still renders the conditions.
        Assert.DoesNotContain("WeatherTitle", Shown(3))
        Assert.Contains("40°F", Shown(3))
    End Sub

    <Fact>
    Public Sub Search_ChoiceIsKeptInACookieForAVisitor()
        Configure(ModuleOf(1, "WeatherStation=USNY1434", "UserInput=True", "DisplayLocation=dnam") & ModuleOf(2, "WeatherStation=USNJ0355", "DisplayLocation=dnam"))
        Browser.Open("/portal/Default.aspx")
        Look(1, "paris")
        Assert.Contains("<div class=""WeatherTitle"">Paris, France</div>", Shown(1))

        Browser.Open("/portal/Default.aspx")
        Assert.Contains("<div class=""WeatherTitle"">Paris, France</div>", Shown(1))
        ' The chosen station is stored in a cookie named after the module's control id, so the
        ' cookie from module 1 cannot affect another module.
        Assert.Equal("FRXX0076", Browser.Cookies.GetCookies(New Uri(Browser.Root))("m1:WeatherLocation").Value)

        ' A fresh Browser has no cookie and gets module 1's configured station back.
        Assert.Contains("<div class=""WeatherTitle"">New York, NY</div>", New Browser().Open("/portal/Default.aspx"))
        Assert.Contains("<div class=""WeatherTitle"">Newark, NJ</div>", New Browser With {.UserAgent = "NoCookies/1.0"}.Open("/portal/Default.aspx"))
    End Sub

    <Fact>
    Public Sub Search_ChoiceIsKeptInTheProfileForASignedInUser()
        ' The id changes with the clock on each run, so a location saved in bob's profile by an
        ' earlier run sits under another module id. For example, ticks ending in 12345 give id
        ' 12355.
        Dim id As Integer = CInt(DateTime.Now.Ticks Mod 100000) + 10
        Configure(ModuleOf(id, "WeatherStation=USNY1434", "UserInput=True", "DisplayLocation=dnam"))
        SignIn("bob")
        Assert.Contains("<div class=""WeatherTitle"">New York, NY</div>", Shown(id))
        Look(id, "newark")
        Assert.Contains("<div class=""WeatherTitle"">Newark, NJ</div>", Shown(id))
        ' A signed-in user's choice is not written to a cookie.
        Assert.Null(Browser.Cookies.GetCookies(New Uri(Browser.Root))($"m{id}:WeatherLocation"))

        ' The second Browser shares no cookies with the first, so seeing Newark here shows that
        ' the choice travels with bob's profile.
        Dim again As New Browser
        SignIn("bob", again)
        Assert.Contains("<div class=""WeatherTitle"">Newark, NJ</div>", again.Html)
    End Sub

    <Fact>
    Public Sub PerUser_ShowsASignedInUsersPostalCode()
        Configure(ModuleOf(1, "WeatherStation=USNY1434", "PerUser=True", "DisplayLocation=dnam") &
                  ModuleOf(2, "WeatherStation=USNY1434", "PerUser=False", "DisplayLocation=dnam"))
        Browser.Open("/portal/Default.aspx")
        Assert.Contains("New York, NY", Shown(1))

        SignIn("alice")
        ' alice's PostalCode replaces the station only in the module with PerUser=True. bob has no
        ' PostalCode, so he falls back to the station.
        Assert.Contains("Newark, NJ", Shown(1))
        Assert.Contains("New York, NY", Shown(2))

        SignIn("bob")
        Assert.Contains("New York, NY", Shown(1))
    End Sub

    <Fact>
    Public Sub Language_PreferredLocaleLooksUpFullCodeThenLanguageThenEnUs()
        Configure(ModuleOf(1, "WeatherStation=USNY1434", "UserInput=True") & ModuleOf(2, "WeatherStation=USNY1434"))
        Dim data As String = Path.Combine(Portal, "DesktopModules", "IxmeRaWeather", "XmlData")
        ' de-DE.xml and de.xml both define FeelsLike, but only de.xml defines Humidity, and
        ' neither defines Dew point. This lets the assertions prove lookup order: the full code
        ' wins, then the language, then English.
        File.WriteAllText(Path.Combine(data, "de-DE.xml"), "<root><data name=""xsl.FeelsLike"">Gefühlt wie</data><data name=""Lookup.Text"">Suchen</data></root>")
        File.WriteAllText(Path.Combine(data, "de.xml"), "<root><data name=""xsl.Humidity"">Luftfeuchtigkeit</data><data name=""xsl.FeelsLike"">Wie</data></root>")
        Try
            SignIn("carol")
            Assert.Contains("Gefühlt wie", Shown(1))
            Assert.Contains("Luftfeuchtigkeit", Shown(1))
            Assert.Contains("Dew point", Shown(1))
            Assert.Contains(">Suchen</a>", Shown(1))
        Finally
            File.Delete(Path.Combine(data, "de-DE.xml"))
            File.Delete(Path.Combine(data, "de.xml"))
        End Try

        ' No fr file exists, so dave's fr-FR falls all the way back to English for both the labels
        ' and the lookup link.
        Configure(ModuleOf(2, "WeatherStation=USNY1434", "UserInput=True"))
        Dim french As New Browser
        SignIn("dave", french)
        Assert.Contains("Feels like", french.Html)
        Assert.Contains(">Look up</a>", french.Html)
    End Sub

    <Fact>
    Public Sub DebugWeatherLang_WritesTheCultures()
        Configure(ModuleOf(1, "WeatherStation=USNY1434"))
        SignIn("carol")
        Browser.Open("/portal/Default.aspx?debugweatherlang=")
        ' The four cultures are expected at the very start of the page. CurrentCulture stays en-US
        ' while the user, portal and weather locales differ.
        Assert.StartsWith("CurrentCulture:en-US<br/>PreferredLocale:de-DE<br/>PortalDefault:de-AT<br/>WeatherLocale:de-DE", Browser.Html)
        Assert.Single(Regex.Matches(Browser.Html, "CurrentCulture:").Cast(Of Match)())
    End Sub

    <Fact>
    Public Sub BadSetting_GoesToTheModulesErrorHandling()
        Configure(ModuleOf(1, "WeatherStation=USNY1434", "DetailedToday=maybe") & ModuleOf(2, "WeatherStation=USNY1434"))
        Browser.Open("/portal/Default.aspx")
        ' Parsing "maybe" as a Boolean fails. The message replaces module 1's content only, and
        ' module 2 still renders.
        Assert.Contains("<div class=""NormalRed"">String was not recognized as a valid Boolean.</div>", Shown(1))
        Assert.DoesNotContain("Weather", Shown(1))
        Assert.Contains("WeatherToday", Shown(2))
    End Sub

    <Fact>
    Public Sub HostSettings_ProxyCarriesTheWeatherRequest()
        Configure(ModuleOf(1, "WeatherStation=FRXX0076", "ExtForecastLength=9"), proxyPort:="1")
        Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Function() Browser.Open("/portal/Default.aspx"))
        Assert.Contains("WebException", failure.Message)
    End Sub
End Class
