Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' What the tests browse with: keeps cookies, and posts a page's form back the way its
''' __doPostBack script does.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' Open resolves its paths against this address.
    ''' </summary>
    Public Const Root As String = "http://127.0.0.1:8080"
    ''' <summary>The folder of the sites that ./start.sh serves.</summary>
    Public Shared ReadOnly Sites As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(New Uri(GetType(Browser).Assembly.CodeBase).LocalPath), "../../../../out"))

    ''' <summary>
    ''' One container for all requests, so the sign-in and session cookies set by one page go with
    ''' the next Open or PostBack.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer
    ''' <summary>
    ''' The body of the last response; PostBack reads its inputs and form action from it, and
    ''' Section and the tests' Shown search it.
    ''' </summary>
    Public Property Html As String
    Public Property UserAgent As String = "Mozilla/5.0 (X11; Linux x86_64) Chrome/120.0"
    ''' <summary>
    ''' The address of the last response after any redirect; PostBack resolves the form's relative
    ''' action against it.
    ''' </summary>
    Private _url As Uri

    Public Function Open(ByVal path As String) As String
        Return Send(New Uri(New Uri(Root), path), Nothing)
    End Function

    ''' <summary>Posts the form back to the control target, with the inputs' values and those given.</summary>
    Public Function PostBack(ByVal target As String, Optional ByVal argument As String = "", Optional ByVal fields As Dictionary(Of String, String) = Nothing) As String
        Dim form As New Dictionary(Of String, String)
        ' Only input tags are collected, so values of textareas and selects reach the post only
        ' through fields. Submit and button inputs are left out, as __doPostBack sends none. An
        ' input without a value is sent as empty.
        For Each input As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim name As String = Attribute(input.Value, "name")
            If name IsNot Nothing AndAlso Not {"submit", "button"}.Contains(Attribute(input.Value, "type")) Then form(name) = If(Attribute(input.Value, "value"), "")
        Next
        ' Set after the inputs so they replace the empty __EVENTTARGET and __EVENTARGUMENT hidden
        ' fields the page renders.
        form("__EVENTTARGET") = target
        form("__EVENTARGUMENT") = argument
        If fields IsNot Nothing Then
            For Each field As KeyValuePair(Of String, String) In fields
                ' Applied last, so a given field overwrites the value the page rendered for the
                ' same name.
                form(field.Key) = field.Value
            Next
        End If
        Dim body As String = String.Join("&", form.Select(Function(f) HttpUtility.UrlEncode(f.Key) & "=" & HttpUtility.UrlEncode(f.Value)))
        ' The action of the first form tag, already HTML-decoded by Attribute, resolved against
        ' the page's own address.
        Return Send(New Uri(_url, Attribute(Regex.Match(Html, "<form[^>]*>").Value, "action")), body)
    End Function

    ''' <summary>The page between a start pattern and the first end pattern after it, no-break spaces as spaces.</summary>
    Public Function Section(ByVal start As String, ByVal ending As String) As String
        ' The lazy group stops at the first ending after the start, and Singleline lets it span
        ' lines. Both arguments are regular expressions; with no match the result is empty.
        Return Regex.Match(Html, start & "(.*?)(" & ending & ")", RegexOptions.Singleline).Groups(1).Value.Replace(ChrW(160), " "c)
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        ' Needs whitespace before the name and a double-quoted value, so "data-name=" never counts
        ' as "name=" and single-quoted or unquoted attributes are not found. The name goes into
        ' the pattern unescaped.
        Dim found As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        ' HtmlDecode turns entities such as &#39; back into characters. Nothing, not an empty
        ' string, marks a missing attribute, which PostBack uses to skip nameless inputs.
        Return If(found.Success, HttpUtility.HtmlDecode(found.Groups(1).Value), Nothing)
    End Function

    Private Function Send(ByVal url As Uri, ByVal body As String) As String
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.Proxy = Nothing
        request.CookieContainer = Cookies
        request.UserAgent = UserAgent
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            Using stream As Stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Using reader As New StreamReader(ex.Response.GetResponseStream())
                Throw New Exception(ex.Message & ": " & reader.ReadToEnd(), ex)
            End Using
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            ' Taken after redirects, for example from the sign-in page, so the next PostBack posts
            ' to the page actually shown.
            _url = response.ResponseUri
            Html = reader.ReadToEnd()
        End Using
        response.Close()
        Return Html
    End Function
End Class
