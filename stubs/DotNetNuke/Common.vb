' Stand-in for the DotNetNuke portal's common helpers that WeatherModule calls.
Imports DotNetNuke.Entities.Portals

Namespace Common

    Public Class Globals
        ''' <summary>The host settings of Portal.config.</summary>
        Public Shared ReadOnly Property HostSettings As Hashtable
            Get
                Return PortalSettings.Values(PortalSettings.Config().SelectNodes("/portal/host/setting"))
            End Get
        End Property
    End Class

End Namespace

Namespace Common.Utilities

    Public Class Null
        Public Shared Function IsNull(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0)
        End Function
    End Class

End Namespace

Namespace Services.Localization
End Namespace
