Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI.WebControls
Public Class Controls

    ''' <summary>
    ''' ForceShow wins over ForceHide. A hidden result is still rendered (Visible stays True) with
    ''' display:none, so client script can show it without a postback; the next toggle shows it.
    ''' </summary>
    Public Shared Sub Toggle(ByRef ctl As WebControl, Optional ByVal ForceShow As Boolean = False, Optional ByVal ForceHide As Boolean = False)
        If ForceShow Then
            ctl.Visible = ForceShow
        ElseIf ForceHide Then
            ctl.Visible = False
        Else
            ctl.Visible = Not ctl.Visible OrElse ctl.Style("display") = "none"
        End If
        If Not ctl.Visible Then
            ' Without this, a hidden control would not be rendered at all, leaving nothing for the
            ' inline style to hide.
            ctl.Visible = True
            ctl.Style.Add("display", "none")
        Else
            ctl.Style.Remove("display")
            ctl.Style.Add("display", "block")
        End If
    End Sub

    ''' <summary>
    ''' Only the server flag changes here. A control hidden this way is absent from the HTML.
    ''' </summary>
    Public Shared Sub ServerToggle(ByRef ctl As WebControl, Optional ByVal ForceShow As Boolean = False, Optional ByVal ForceHide As Boolean = False)
        If ForceShow Then
            ctl.Visible = ForceShow
        ElseIf ForceHide Then
            ctl.Visible = False
        Else
            ctl.Visible = Not ctl.Visible
        End If
    End Sub

    ''' <summary>
    ''' Hides with display:none instead of leaving the control out of the page, so it always
    ''' renders; the next toggle shows it.
    ''' </summary>
    Public Shared Sub ClientToggle(ByRef ctl As WebControl)
        ctl.Visible = Not ctl.Visible OrElse ctl.Style("display") = "none"
        If Not ctl.Visible Then
            ctl.Visible = True
            ctl.Style.Add("display", "none")
        Else
            ctl.Style.Remove("display")
            ctl.Style.Add("display", "block")
        End If
    End Sub


End Class
