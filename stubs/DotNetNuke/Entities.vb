' Stand-in for the DotNetNuke portal's entities: the module base class, the portal settings
' and the users, as far as WeatherModule uses them. Their values come from the stand-in
' portal's Portal.config.
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users

Namespace Entities.Modules

    Public Interface IPortable
        Function ExportModule(ByVal ModuleID As Integer) As String
        Sub ImportModule(ByVal ModuleID As Integer, ByVal Content As String, ByVal Version As String, ByVal UserID As Integer)
    End Interface

    ''' <summary>
    ''' A module's view. The portal page sets ID, ModuleId and Settings before its Init runs.
    ''' </summary>
    Public Class PortalModuleBase
        Inherits UserControl

        Public Property ModuleId As Integer = -1
        Public Property Settings As New Hashtable

        ''' <summary>The view's folder, with a trailing "/".</summary>
        Public ReadOnly Property ModulePath As String
            Get
                Return TemplateSourceDirectory & "/"
            End Get
        End Property

        Public ReadOnly Property UserInfo As UserInfo
            Get
                Return DotNetNuke.Entities.Users.UserInfo.Current()
            End Get
        End Property

        Public ReadOnly Property UserId As Integer
            Get
                Return UserInfo.UserID
            End Get
        End Property

        Public ReadOnly Property PortalSettings As PortalSettings
            Get
                Return New PortalSettings
            End Get
        End Property
    End Class

End Namespace

Namespace Entities.Portals

    Public Class PortalSettings
        ''' <summary>The stand-in portal's configuration, ~/Portal.config, read anew on each request.</summary>
        Public Shared Function Config() As XmlDocument
            Dim context As HttpContext = HttpContext.Current
            If context.Items("Portal.config") Is Nothing Then
                Dim document As New XmlDocument
                document.Load(context.Server.MapPath("~/Portal.config"))
                context.Items("Portal.config") = document
            End If
            Return DirectCast(context.Items("Portal.config"), XmlDocument)
        End Function

        ''' <summary>The name and value attributes of setting elements.</summary>
        Public Shared Function Values(ByVal settings As XmlNodeList) As Hashtable
            Dim table As New Hashtable
            For Each node As XmlElement In settings
                table(node.GetAttribute("name")) = node.GetAttribute("value")
            Next
            Return table
        End Function

        Public ReadOnly Property DefaultLanguage As String
            Get
                Return Config().DocumentElement.GetAttribute("defaultLanguage")
            End Get
        End Property
    End Class

End Namespace

Namespace Entities.Users

    Public Class UserInfo
        Public Property UserID As Integer = -1
        Public Property Username As String = String.Empty
        Public Property Profile As New UserProfile(String.Empty)

        ''' <summary>The signed-in user that Portal.config lists, or a visitor with UserID -1.</summary>
        Public Shared Function Current() As UserInfo
            Dim user As New UserInfo
            Dim context As HttpContext = HttpContext.Current
            If context.Request.IsAuthenticated Then
                Dim node As XmlElement = Find(context.User.Identity.Name)
                If node IsNot Nothing Then
                    user.UserID = Integer.Parse(node.GetAttribute("id"))
                    user.Username = node.GetAttribute("name")
                    user.Profile = New UserProfile(user.Username)
                End If
            End If
            Return user
        End Function

        Public Shared Function Find(ByVal name As String) As XmlElement
            For Each node As XmlElement In PortalSettings.Config().SelectNodes("/portal/users/user")
                If node.GetAttribute("name") = name Then Return node
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A user's profile: the properties that Portal.config gives the user, and those set since,
    ''' which are kept while the application runs. A visitor's profile is empty.
    ''' </summary>
    Public Class UserProfile
        Private Shared ReadOnly Stored As New Hashtable
        Private ReadOnly _username As String

        Public Sub New(ByVal username As String)
            _username = username
        End Sub

        Public ReadOnly Property PostalCode As String
            Get
                Return GetPropertyValue("PostalCode")
            End Get
        End Property

        Public ReadOnly Property PreferredLocale As String
            Get
                Return GetPropertyValue("PreferredLocale")
            End Get
        End Property

        Public Function GetPropertyValue(ByVal name As String) As String
            If _username.Length = 0 Then Return String.Empty
            SyncLock Stored
                If Stored.Contains(_username & "|" & name) Then Return Stored(_username & "|" & name).ToString
            End SyncLock
            Return UserInfo.Find(_username).GetAttribute(name)
        End Function

        Public Sub SetProfileProperty(ByVal name As String, ByVal value As String)
            If _username.Length = 0 Then Return
            SyncLock Stored
                Stored(_username & "|" & name) = value
            End SyncLock
        End Sub
    End Class

End Namespace
