Imports System.Net
Imports IxmeRa.Controls.Helpers.Common
Imports IxmeRa.Controls.Helpers.Web

''' <summary>The helper library's classes that need no page.</summary>
Public Class HelpersTests
    <Fact>
    Public Sub StopWatch_AfterResetMeasuresUpToNow()
        Dim watch As New StopWatch
        ' Reset comes before Start; the time must count only from the new Start.
        watch.Reset()
        watch.Start()
        Threading.Thread.Sleep(50)
        ' GetTime returns text in seconds; after a 50 ms sleep it must lie between 0.04 and 5.
        Assert.InRange(Single.Parse(watch.GetTime()), 0.04F, 5.0F)
    End Sub

    <Fact>
    Public Sub MakeRequest_GivesTheProxyTheDomainUsersCredentials()
        ' The user "CORP\carol" is expected to be split at the backslash into the domain and the
        ' user name of the proxy's credentials.
        Dim request As HttpWebRequest = New MakeRequest().Create("http://xoap.weather.com/", "127.0.0.1", 8089, "CORP\carol", "secret")
        Dim credential As NetworkCredential = request.Proxy.Credentials.GetCredential(New Uri("http://127.0.0.1:8089"), "Basic")
        Assert.Equal({"CORP", "carol", "secret"}, {credential.Domain, credential.UserName, credential.Password})
    End Sub
End Class
