Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>The helper library's example page, served by ./start.sh with its mail server.</summary>
Public Class HelpersPageTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test starts with an empty cookie
    ''' container.
    ''' </summary>
    Private ReadOnly Browser As New Browser
    ''' <summary>
    ''' The mail server run by start.sh delivers each message as one file in this Maildir folder.
    ''' </summary>
    Private Shared ReadOnly Mailbox As String = Path.Combine(Browser.Sites, "run", "Maildir", "new")

    Private Function Shown(ByVal id As String) As String
        ' The text of the span with that id, up to the first closing span, HTML-decoded; empty
        ' when there is no such span.
        Return HttpUtility.HtmlDecode(Regex.Match(Browser.Html, $"<span id=""{id}"">(.*?)</span>").Groups(1).Value)
    End Function

    ''' <summary>Sends from the page with a button, and returns the mail that arrived.</summary>
    Private Function Send(ByVal button As String, ByVal attachments As String) As String
        ' A new GUID in the subject tells this send's mail apart from mails left in the folder by
        ' earlier sends.
        Dim subject As String = button & " " & Guid.NewGuid().ToString("N")
        Browser.Open("/helpers/Default.aspx")
        ' Only subject and attachments are replaced; sender, recipient and body keep the values
        ' the page rendered, which supply the body text the tests look for.
        Browser.PostBack(button, "", New Dictionary(Of String, String) From {{"subject", subject}, {"attachments", attachments}})
        ' Polls up to 50 times at 100 ms, about five seconds, because the mail reaches the folder
        ' after the postback has returned.
        For attempt As Integer = 1 To 50
            For Each mail As String In Directory.GetFiles(Mailbox)
                If File.ReadAllText(mail).Contains("Subject: " & subject) Then Return File.ReadAllText(mail)
            Next
            Threading.Thread.Sleep(100)
        Next
        ' The page's result label is added to the message to show what the page reported.
        Throw New Exception("No mail arrived: " & Shown("mailResult"))
    End Function

    Private Shared Function Attachment(ByVal text As String) As String
        ' A real file, so the mail must carry its name as an attachment.
        Dim file As String = Path.GetTempFileName()
        System.IO.File.WriteAllText(file, text)
        Return file
    End Function

    <Fact>
    Public Sub Email_SendAttachesAFileSkippingBlankAndMissingPaths()
        Dim file As String = Attachment("attached text")
        ' The attachments text holds a real file, a blank line and a missing path; exactly one
        ' attachment part must arrive.
        Dim mail As String = Send("send", file & vbLf & vbLf & "/no/such/missing.txt")
        Assert.Matches("^Sent with attachments in [0-9.]+ s$", Shown("mailResult"))
        Assert.Contains("A message from the helpers' example.", mail)
        Assert.Contains(Path.GetFileName(file), mail)
        Assert.DoesNotContain("missing.txt", mail)
        Assert.Equal(1, Regex.Matches(mail, "Content-Disposition: attachment").Count)
    End Sub

    <Fact>
    Public Sub Email_SendWithoutAttachments()
        ' Attachments are typed, but this button sends without them, so no attachment part may
        ' appear.
        Dim mail As String = Send("sendWithout", Attachment("not attached"))
        Assert.Matches("^Sent without attachments in [0-9.]+ s$", Shown("mailResult"))
        Assert.Contains("A message from the helpers' example.", mail)
        Assert.DoesNotContain("Content-Disposition: attachment", mail)
    End Sub

    <Fact>
    Public Sub Email_SendMailMultipleAttachmentsAttachesAFile()
        Dim file As String = Attachment("attached text")
        ' Lines here end in LF only.
        Dim mail As String = Send("sendMultiple", file & vbLf & "/no/such/missing.txt")
        Assert.Matches("^Sent with SendMailMultipleAttachments in [0-9.]+ s$", Shown("mailResult"))
        Assert.Contains(Path.GetFileName(file), mail)
        Assert.Equal(1, Regex.Matches(mail, "Content-Disposition: attachment").Count)
    End Sub

    Private Sub Impersonate(ByVal user As String)
        Browser.Open("/helpers/Default.aspx")
        ' Both accounts are tried with the same password, so only the user name decides which
        ' outcome the tests expect.
        Browser.PostBack("impersonate", "", New Dictionary(Of String, String) From {{"domain", "."}, {"username", user}, {"password", "any"}})
    End Sub

    <Fact>
    Public Sub Impersonation_RunsAsTheAccountTypedUntilUndone()
        Impersonate("nobody")
        ' While impersonating, the identity is the typed name; after undoing, it is the test
        ' process's user again.
        Assert.Equal($"IsImpersonated=True; identity while impersonating: nobody; after undoing: {Environment.UserName}", Shown("identityResult"))
    End Sub

    <Fact>
    Public Sub Impersonation_OfAnUnknownAccountFails()
        Impersonate("no-such-account")
        ' An unknown account does not throw: IsImpersonated is False and the identity never
        ' changes.
        Assert.Equal($"IsImpersonated=False; identity while impersonating: {Environment.UserName}; after undoing: {Environment.UserName}", Shown("identityResult"))
    End Sub

    <Fact>
    Public Sub Controls_ToggleHidesInThePageAndServerToggleLeavesItOut()
        ' Matches the panel's opening tag with any attributes, including its style.
        Dim panel As String = "<div id=""panel""[^>]*>"
        Browser.Open("/helpers/Default.aspx")
        ' Each PostBack posts the page just returned, so the second toggle starts from the state
        ' the first left.
        Browser.PostBack("toggle")
        Assert.Contains("display:none", Regex.Match(Browser.Html, panel).Value)
        Browser.PostBack("toggle")
        Assert.Contains("display:block", Regex.Match(Browser.Html, panel).Value)
        ' Reopened so each toggle kind starts from a visible panel.
        Browser.Open("/helpers/Default.aspx")
        Browser.PostBack("clientToggle")
        Assert.Contains("display:none", Regex.Match(Browser.Html, panel).Value)
        Browser.PostBack("clientToggle")
        Assert.Contains("display:block", Regex.Match(Browser.Html, panel).Value)
        Browser.Open("/helpers/Default.aspx")
        Browser.PostBack("serverToggle")
        ' ServerToggle leaves the div out of the HTML altogether rather than styling it.
        Assert.DoesNotMatch(panel, Browser.Html)
        Browser.PostBack("serverToggle")
        Assert.Matches(panel, Browser.Html)
    End Sub

    <Fact>
    Public Sub Parameters_AreReadTyped()
        Dim id As Guid = Guid.NewGuid()
        ' When smid is given without sactl, mid is still read from mid, so 5 is expected.
        Browser.Open($"/helpers/Default.aspx?mid=5&smid=7&name=x&id={id}")
        Assert.Equal($"mid=5; name=x; id={id}", Shown("parameters"))
        Browser.Open("/helpers/Default.aspx?mid=5&smid=7&sactl=loader")
        ' When sactl=loader is present, mid is read from smid (7). A missing name reads as empty,
        ' and a missing id reads as Guid.Empty.
        Assert.Equal($"mid=7; name=; id={Guid.Empty}", Shown("parameters"))
        Browser.Open("/helpers/Default.aspx?mid=abc")
        Assert.StartsWith("mid=-1;", Shown("parameters"))
        Browser.Open("/helpers/Default.aspx?mid=1.5")
        ' A decimal is no integer, so it also reads as -1.
        Assert.StartsWith("mid=-1;", Shown("parameters"))
        Browser.Open("/helpers/Default.aspx?id=not-a-guid")
        ' A malformed Guid throws, and the page's Catch shows the message instead.
        Assert.StartsWith("FormatException: ", Shown("parameters"))
    End Sub

    <Fact>
    Public Sub OneClickButtons_DisableThemselvesAndPostBack()
        Browser.Open("/helpers/Default.aspx")
        ' The button sets its value and the link button its innerHTML, before both disable
        ' themselves and post back. The quotes appear as &#39; because the script sits in an HTML
        ' attribute.
        Assert.Contains("this.value = &#39;Please wait...&#39;;this.disabled = true;__doPostBack(&#39;send&#39;,&#39;&#39;);", Browser.Html)
        Assert.Contains("this.innerHTML = &#39;Please wait...&#39;;this.disabled = true;__doPostBack(&#39;sendMultiple&#39;,&#39;&#39;);", Browser.Html)
    End Sub

    <Fact>
    Public Sub Localization_TranslatesTheListsKeys()
        Browser.Open("/helpers/Default.aspx")
        ' The list's keys must come out as their English texts, in the list's order.
        Assert.Matches(">Monday</option>\s*<option[^>]*>Wind</option>\s*<option[^>]*>Sunny</option>", Browser.Html)
    End Sub

    <Fact>
    Public Sub Localization_ARegionalCultureWithNoFileFallsBackToItsLanguageThenEnUs()
        Dim site As String = Path.Combine(Browser.Sites, "helpers")
        ' A copy of the example page with the fr-CA culture, for which no fr-CA file exists.
        File.WriteAllText(Path.Combine(site, "Culture.aspx"), File.ReadAllText(Path.Combine(site, "Default.aspx")).Replace("<%@ Page ", "<%@ Page UICulture=""fr-CA"" "))
        ' fr.xml translates only the Monday key, so Lundi shows that fr-CA fell back to fr. Wind,
        ' missing from fr.xml, still shows in English.
        File.WriteAllText(Path.Combine(site, "XmlData", "fr.xml"), "<root><data name=""xml.Day.Monday"">Lundi</data></root>")
        Try
            Browser.Open("/helpers/Culture.aspx")
            Assert.Matches(">Lundi</option>\s*<option[^>]*>Wind</option>", Browser.Html)
        Finally
            ' fr.xml is removed whatever the outcome, so later runs find no French file.
            File.Delete(Path.Combine(site, "XmlData", "fr.xml"))
        End Try
    End Sub
End Class
