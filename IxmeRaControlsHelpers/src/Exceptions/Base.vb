Imports System.Web
Imports System.Security.Permissions

Namespace Exceptions
''' <summary>
''' These exception types carry only a message. Callers tell the cases apart by type.
''' </summary>
Public Class Base
    Inherits Exception

    ''' <summary>
    ''' The parameterless form leaves Message at the default text that Exception supplies.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    ''' <summary>
    ''' Wrapping keeps the original failure in InnerException, so its type and stack trace stay
    ''' available to whoever catches this.
    ''' </summary>
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub


End Class


''' <summary>
''' Thrown by Localization.LoadResources when a language XML file is absent.
''' </summary>
Public Class MissingFiles
    Inherits Exception

    ''' <summary>
    ''' Derives from Exception, not Base, so a Catch for Base does not catch it; GetString catches
    ''' MissingFiles by its own type.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub


End Class

''' <summary>
''' Like MissingFiles, it inherits Exception directly, so only a Catch for BehindProxy or Exception
''' handles it.
''' </summary>
Public Class BehindProxy
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub


End Class
Public Class FullTrust
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    ''' <summary>
    ''' The two-argument form keeps the underlying cause in InnerException for code that catches
    ''' FullTrust.
    ''' </summary>
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub


End Class

End Namespace
