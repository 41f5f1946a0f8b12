Imports System.Security.Principal
Imports IxmeRa.Controls.Helpers.Common
Imports IxmeRa.Controls.Helpers.Security
Imports IxmeRa.Controls.Helpers.Web
Imports IxmeRa.Controls.Helpers.WebControls

''' <summary>Calls each helper on what the visitor types or asks for, and shows the result.</summary>
Public Class ExamplePage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each field is filled from the markup control whose ID matches its name. The page tests post
    ''' back to these IDs ("send", "subject", "attachments" and others), so renaming one here or in
    ''' the markup breaks them.
    ''' </summary>
    Protected WithEvents mailFrom, mailTo, subject, body, attachments As TextBox
    Protected WithEvents send, sendWithout As OneClickButton
    Protected WithEvents sendMultiple As OneClickLinkButton
    Protected WithEvents mailResult As Label

    Protected WithEvents domain, username, password As TextBox
    Protected WithEvents impersonate As OneClickButton
    Protected WithEvents identityResult As Label

    Protected WithEvents panel As Panel
    Protected WithEvents toggle, serverToggle, clientToggle As OneClickButton

    Protected WithEvents parameters As Label
    Protected WithEvents translated As DropDownList

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Only the first request translates the list; postbacks rely on the list keeping its items
        ' between requests.
        If Not IsPostBack Then Localization.TranslateListControl(translated)
        Try
            ' Per the page tests, a mid that is no integer reads as -1, and a missing id reads as
            ' Guid.Empty. A malformed id throws FormatException, which the Catch shows in place of
            ' the values.
            parameters.Text = String.Format("mid={0}; name={1}; id={2}", Parameter.GetInteger("mid"), Parameter.GetString("name"), Parameter.GetGuid("id"))
        Catch ex As FormatException
            parameters.Text = "FormatException: " & ex.Message
        End Try
    End Sub

    Private Function Files() As ArrayList
        ' Splitting on both CRLF and LF gives one entry per line whichever ending the browser
        ' sent. StringSplitOptions.None keeps blank lines as empty entries, so "a" LF LF "b" gives
        ' three paths. The page tests expect the send to skip that empty entry and any missing
        ' file.
        Return New ArrayList(attachments.Text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None))
    End Function

    Private Sub Mail(ByVal sending As Action, ByVal how As String)
        ' The measured span covers only the sending delegate; GetTime's text goes straight into
        ' the label, where the tests expect digits and dots followed by " s".
        Dim watch As New StopWatch
        watch.Start()
        sending()
        watch.Stop()
        mailResult.Text = String.Format("Sent {0} in {1} s", how, watch.GetTime())
    End Sub

    Private Sub send_Click(ByVal sender As Object, ByVal e As EventArgs) Handles send.Click
        Mail(Sub() Call New Email().Send(mailFrom.Text, mailTo.Text, subject.Text, body.Text, Files()), "with attachments")
    End Sub

    Private Sub sendWithout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles sendWithout.Click
        Mail(Sub() Call New Email().Send(mailFrom.Text, mailTo.Text, subject.Text, body.Text), "without attachments")
    End Sub

    Private Sub sendMultiple_Click(ByVal sender As Object, ByVal e As EventArgs) Handles sendMultiple.Click
        ' Unlike the two Send overloads, this shared method is given the host "localhost" as an
        ' argument.
        Mail(Sub() Email.SendMailMultipleAttachments(mailFrom.Text, mailTo.Text, subject.Text, body.Text, Files(), "localhost"), "with SendMailMultipleAttachments")
    End Sub

    Private Sub impersonate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles impersonate.Click
        Dim account As New Impersonation(domain.Text, username.Text, password.Text)
        account.Impersonate()
        ' Read between the two calls so the label shows the identity the thread had while
        ' impersonating.
        Dim during As String = WindowsIdentity.GetCurrent().Name
        account.UndoImpersonation()
        ' IsImpersonated is read after UndoImpersonation. The tests still expect True for an
        ' account that was impersonated and False for an unknown one, so it reports whether
        ' Impersonate succeeded rather than the current state.
        identityResult.Text = String.Format("IsImpersonated={0}; identity while impersonating: {1}; after undoing: {2}", account.IsImpersonated, during, WindowsIdentity.GetCurrent().Name)
    End Sub

    Private Sub toggle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles toggle.Click
        ' Per the page tests, Toggle and ClientToggle flip the panel's style between display:none
        ' and display:block, while ServerToggle leaves the panel's div out of the HTML and then
        ' brings it back.
        Helpers.Controls.Toggle(panel)
    End Sub

    Private Sub serverToggle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles serverToggle.Click
        Helpers.Controls.ServerToggle(panel)
    End Sub

    Private Sub clientToggle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles clientToggle.Click
        Helpers.Controls.ClientToggle(panel)
    End Sub
End Class
