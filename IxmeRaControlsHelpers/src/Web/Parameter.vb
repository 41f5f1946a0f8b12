' Reads request values by name through the HttpRequest indexer, which searches the query string,
' form, cookies and server variables. When the value is absent, each method returns the matching
' Common.Null value.
Imports System.Web

Namespace Web
Public Class Parameter

    Public Shared Function GetInteger(ByVal name As String) As Integer

        ' When sactl is "loader", a request for "mid" reads "smid" instead.
        Dim readSmid As Boolean = Page.CurrentRequest("sactl") = "loader" AndAlso name = "mid"
        If readSmid = True Then name = "smid"

        If Page.CurrentRequest(name) <> "" Then
            ' A missing, non-numeric or non-integer value, such as "1.5", gives -1.
            Dim value As Integer
            If Integer.TryParse(Page.CurrentRequest(name), value) Then
                Return value
            End If
        End If

        Return Common.Null.NullInteger
    End Function

    Public Shared Function GetString(ByVal name As String) As String
        ' if not empty return, else null
        If Not Page.CurrentRequest(name) = "" Then
            If Page.CurrentRequest(name).Length > 0 Then
                Return Convert.ToString(Page.CurrentRequest(name))
            End If
        End If

        Return Common.Null.NullString
    End Function

    Public Shared Function GetGuid(ByVal name As String) As System.Guid

        ' if not empty return, else null
        If Not Page.CurrentRequest(name) Is Nothing Then

            If Page.CurrentRequest(name).Length > 0 Then
                ' A non-empty value that is not a GUID makes the Guid constructor throw
                ' FormatException.
                Dim objGuid As New Guid(Page.CurrentRequest(name))
                Return objGuid
            End If

        End If

        Return Common.Null.NullGuid
    End Function


End Class
End Namespace
