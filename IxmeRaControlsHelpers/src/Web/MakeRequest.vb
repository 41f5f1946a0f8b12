' Builds HttpWebRequest objects with a fixed user agent, optionally sent through a proxy with
' credentials. Each Create keeps the built request in a field. When HttpWebRequest.Create raises a
' WebException, Create stores the exception text in ErrorMessage and returns Nothing instead of
' throwing. A later successful call leaves the earlier ErrorMessage in place.
Imports System
Imports System.Web
Imports System.Net
Imports System.IO

Namespace Web
Public Class MakeRequest

    Private objWebRequest As HttpWebRequest
    Private _ErrorMessage As String

    Public Function Create(ByVal Url As String, ByVal ProxyServer As String, ByVal ProxyPort As Integer, ByVal ProxyUsername As String, ByVal ProxyPassword As String) As HttpWebRequest
        ' Parameters
        Try
            objWebRequest = CType(HttpWebRequest.Create(Url), HttpWebRequest)
            ' With a server but no port, the proxy is built from the server string alone.
            If Not Common.Null.IsNull(ProxyServer) Then
                If Not Common.Null.IsNull(ProxyPort) Then
                    objWebRequest.Proxy = New WebProxy(ProxyServer, ProxyPort)
                Else
                    objWebRequest.Proxy = New WebProxy(ProxyServer)
                End If

                ' The credentials go on the proxy, which asks for them.
                If Not (Common.Null.IsNull(ProxyUsername) OrElse Common.Null.IsNull(ProxyPassword)) Then
                    If ProxyUsername.IndexOf("\"c) = -1 Then
                        ' No domain/username combination
                        objWebRequest.Proxy.Credentials = New NetworkCredential(ProxyUsername, ProxyPassword)
                    Else
                        ' Domain/username combination present
                        Dim ProxyDomain As String = Strings.Left(ProxyUsername, InStr(ProxyUsername, "\") - 1)
                        objWebRequest.Proxy.Credentials = New NetworkCredential(ProxyUsername.Substring(ProxyDomain.Length + 1), ProxyPassword, ProxyDomain)
                    End If
                End If
            End If
            objWebRequest.UserAgent = "ixmera.com explorer"

            Return objWebRequest
        Catch Exc As WebException
            ' The function then ends without a Return, so the caller gets Nothing.
            _ErrorMessage = Exc.ToString
        End Try
    End Function

    Public Function Create(ByVal Url As String) As HttpWebRequest
        Try
            objWebRequest = CType(HttpWebRequest.Create(Url), HttpWebRequest)
            objWebRequest.UserAgent = "ixmera.com helpers"

            Return objWebRequest

        Catch Exc As WebException
            _ErrorMessage = Exc.ToString
        End Try
    End Function

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
    End Property
End Class
End Namespace
