' Sends mail through System.Web.Mail. The two instance Send overloads always use the SMTP server
' on localhost, and one of them also adds attachments. The shared SendMailMultipleAttachments
' sends plain text and changes the server only when one is given. Attachment paths that are blank
' or name no existing file are skipped without error by FileExists.
Imports System.Web

Namespace Web
Public Class Email

    Public Sub Send(ByVal sendFrom As String, ByVal sendTo As String, ByVal Subject As String, ByVal Body As String, ByVal AttachedFiles As System.Collections.ArrayList)
        Dim objMail As System.Web.Mail.MailMessage = New System.Web.Mail.MailMessage
        objMail.To = sendTo
        objMail.From = sendFrom
        objMail.Subject = Subject
        objMail.Body = Body

        If Not AttachedFiles Is Nothing Then
            Dim objAttachment As System.Web.Mail.MailAttachment
            Dim attachedFile As String

            For Each attachedFile In AttachedFiles
                If FileExists(attachedFile) Then
                    objAttachment = New System.Web.Mail.MailAttachment(attachedFile)
                    objMail.Attachments.Add(objAttachment)
                End If
            Next
        End If

        ' SmtpMail.SmtpServer is a shared setting, so later sends that don't set it also use
        ' localhost.
        System.Web.Mail.SmtpMail.SmtpServer = "localhost"
        System.Web.Mail.SmtpMail.Send(objMail)
    End Sub

    Public Sub Send(ByVal sendFrom As String, ByVal sendTo As String, ByVal Subject As String, ByVal Body As String)
        Dim objMail As System.Web.Mail.MailMessage = New System.Web.Mail.MailMessage

        objMail.To = sendTo
        objMail.From = sendFrom
        objMail.Subject = Subject
        objMail.Body = Body

        System.Web.Mail.SmtpMail.SmtpServer = "localhost"
        System.Web.Mail.SmtpMail.Send(objMail)

    End Sub

    Public Shared Sub SendMailMultipleAttachments(ByVal From As String, ByVal sendTo As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentFiles As ArrayList = Nothing, Optional ByVal SMTPServer As String = "")
        Dim i As Integer, intN As Integer
        Dim objMail As New Mail.MailMessage

        Try
            With objMail
                .To = sendTo
                .From = From
                .Subject = Subject
                .Body = Body
                .BodyFormat = Mail.MailFormat.Text

                If Not AttachmentFiles Is Nothing Then

                    intN = AttachmentFiles.Count - 1
                    For i = 0 To intN
                        If FileExists(AttachmentFiles.Item(i)) = True Then
                            .Attachments.Add(New Mail.MailAttachment(AttachmentFiles.Item(i)))
                        End If
                    Next

                End If

            End With

            ' An empty SMTPServer keeps whatever server was last set, such as localhost from Send.
            If SMTPServer <> "" Then Mail.SmtpMail.SmtpServer = SMTPServer
            Mail.SmtpMail.Send(objMail)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Private Shared Function FileExists(ByVal FileFullPath As String) As Boolean
        ' VB's Trim turns Nothing into "", so a null path also returns False.
        If Trim(FileFullPath) = "" Then
            Return False
        Else
            Dim objFileInfo As New System.IO.FileInfo(FileFullPath)
            ' Exists is False for directories as well as missing paths, so only files are
            ' attached.
            Return objFileInfo.Exists
        End If

    End Function

End Class
End Namespace
