' Runs code under another Windows account. Impersonate first reverts the thread to its own
' identity, then logs on with the stored domain, user name and password. It duplicates the token,
' starts impersonating the duplicate, and records the outcome in IsImpersonated. UndoImpersonation
' acts through the kept context only when IsImpersonated is True, so it pairs with a successful
' Impersonate on the same instance. The token handles are closed both on success and when a step
' reports failure.
Imports System
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace Security
Public Class Impersonation
    ''' <summary>
    ''' Logon type and provider passed to LogonUserA.
    ''' </summary>
    Private Const LOGON32_LOGON_INTERACTIVE As Integer = 2
    Private Const LOGON32_PROVIDER_DEFAULT As Integer = 0
    ''' <summary>
    ''' Set by Impersonate and used by UndoImpersonation to restore the earlier identity.
    ''' </summary>
    Dim impersonationContext As WindowsImpersonationContext

    <DllImport("advapi32.dll")> _
    Public Shared Function LogonUserA(ByVal lpszUserName As String, ByVal lpszDomain As String, ByVal lpszPassword As String, ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As IntPtr) As Integer
    End Function
    Declare Auto Function DuplicateToken Lib "advapi32.dll" (ByVal hToken As IntPtr, ByVal impersonationLevel As Integer, ByRef hNewToken As IntPtr) As Integer
    Declare Auto Function RevertToSelf Lib "advapi32.dll" () As Boolean
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

    Private _domain As String = ""
    Private _username As String = ""
    Private _password As String = ""
    Private _isImpersonated As Boolean = False

    Public Property IsImpersonated() As Boolean
        Get
            Return _isImpersonated
        End Get
        Set(ByVal Value As Boolean)
            _isImpersonated = Value
        End Set
    End Property


    ''' <summary>
    ''' Only stores the credentials; no logon happens until Impersonate.
    ''' </summary>
    Public Sub New(ByVal domain As String, ByVal username As String, ByVal password As String)
        Me.Domain = domain
        Me.Username = username
        Me.Password = password
    End Sub

    Public Property Domain() As String
        Get
            Return _domain
        End Get
        Set(ByVal Value As String)
            _Domain = Value
        End Set
    End Property


    Public Property Username() As String
        Get
            Return _username
        End Get
        Set(ByVal Value As String)
            _username = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

    Public Sub Impersonate()
        Dim token As IntPtr = IntPtr.Zero
        Dim tokenDuplicate As IntPtr = IntPtr.Zero
        Dim windowsimpersonationidentity As WindowsIdentity
        Dim returnValue As Integer
        ' Clears any impersonation already on the thread, so the logon runs as the process
        ' identity.
        If RevertToSelf() Then
            returnValue = LogonUserA(Username, Domain, Password, LOGON32_LOGON_INTERACTIVE, LOGON32_PROVIDER_DEFAULT, token)
            ' LogonUserA and DuplicateToken return nonzero on success.
            If returnValue <> 0 Then
                returnValue = DuplicateToken(token, 2, tokenDuplicate)
                If returnValue <> 0 Then
                    ' The duplicate, not the logon token, backs the identity that is impersonated.
                    windowsimpersonationidentity = New WindowsIdentity(tokenDuplicate)
                    impersonationContext = windowsimpersonationidentity.Impersonate
                    If Not (impersonationContext Is Nothing) Then
                        ' Both handles are closed before the early return, so the cleanup below
                        ' runs only on failure.
                        CloseHandle(token)
                        CloseHandle(tokenDuplicate)
                        IsImpersonated = True
                        Exit Sub
                    End If
                End If
            End If
        End If
        ' Failure path: closes any handle an earlier step produced; IntPtr.Zero means that step
        ' never produced one.
        If (Not token.Equals(IntPtr.Zero)) Then
            CloseHandle(token)
        End If
        If (Not tokenDuplicate.Equals(IntPtr.Zero)) Then
            CloseHandle(tokenDuplicate)
        End If
        IsImpersonated = False
    End Sub

    Public Sub UndoImpersonation()
        ' IsImpersonated stays True after Undo.
        If IsImpersonated = True Then
            impersonationContext.Undo()
        End If

    End Sub


End Class
End Namespace
