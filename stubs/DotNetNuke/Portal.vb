' Stand-in for the DotNetNuke portal's pages: a page that shows the modules that Portal.config
' lists, and a sign-in page for the users it lists.
Imports System.Web.Security
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users

Namespace Portal

    Public Class DefaultPage
        Inherits Page

        Protected WithEvents modules As PlaceHolder

        ''' <summary>Loads each module's view and gives it its ID, ModuleId and settings before its Init runs.</summary>
        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            For Each node As XmlElement In PortalSettings.Config().SelectNodes("/portal/module")
                Dim view As PortalModuleBase = DirectCast(LoadControl(node.GetAttribute("src")), PortalModuleBase)
                view.ID = node.GetAttribute("controlId")
                view.ModuleId = Integer.Parse(node.GetAttribute("id"))
                view.Settings = PortalSettings.Values(node.SelectNodes("setting"))
                modules.Controls.Add(New LiteralControl(String.Format("<div class=""Module"" id=""Module{0}"">", view.ModuleId)))
                modules.Controls.Add(view)
                modules.Controls.Add(New LiteralControl("</div>"))
            Next
        End Sub
    End Class

    Public Class LoginPage
        Inherits Page

        Protected WithEvents username As TextBox
        Protected WithEvents password As TextBox
        Protected WithEvents signin As Button
        Protected WithEvents message As Label

        Private Sub signin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles signin.Click
            Dim user As XmlElement = UserInfo.Find(username.Text)
            If user IsNot Nothing AndAlso user.GetAttribute("password") = password.Text Then
                FormsAuthentication.RedirectFromLoginPage(username.Text, False)
            Else
                message.Text = "Unknown user name or wrong password."
            End If
        End Sub
    End Class

End Namespace
