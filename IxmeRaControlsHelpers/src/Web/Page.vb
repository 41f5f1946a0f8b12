' Shared shortcuts to HttpContext.Current and its Request, Response and User. Each property reads
' HttpContext.Current on every access, so outside a request the context is Nothing and the other
' three throw.
Imports System.Web
Imports System.Security.Principal

Namespace Web
Public Class Page

    Public Shared ReadOnly Property CurrentContext() As HttpContext
        Get
            Return HttpContext.Current
        End Get
    End Property
    Public Shared ReadOnly Property CurrentRequest() As HttpRequest
        Get
            Return HttpContext.Current.Request
        End Get
    End Property

    Public Shared ReadOnly Property CurrentResponse() As HttpResponse
        Get
            Return HttpContext.Current.Response
        End Get
    End Property

    Public Shared ReadOnly Property CurrentUser() As IPrincipal
        Get
            Return HttpContext.Current.User
        End Get
    End Property

End Class
End Namespace
