Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft
Imports Microsoft.VisualBasic

Namespace WebControls
''' <summary>
''' On click, runs client validation, shows WaitText, disables itself and posts back itself.
''' </summary>
Public Class OneClickButton
    Inherits System.Web.UI.WebControls.Button

    Private _waitText As String = "Please wait..."

    <Description("The text displayed by the button after it has been clicked."), Category("Appearance"), DefaultValue("Please wait...")> _
    Public Property WaitText() As String
        Get
            Return _waitText
        End Get
        Set(ByVal Value As String)
            _waitText = Value
        End Set
    End Property

    ''' <summary>
    ''' A disabled submit button is not sent with the form, so an explicit postback reference is
    ''' needed to raise Click.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        Dim scriptBuilder As New StringBuilder()
        ' Disable the client-side validation prior to posting back,
        ' or else the Disabled value will cause the postback not to 
        ' register.
        scriptBuilder.Append("if (typeof(Page_ClientValidate) == 'function') { ")
        ' Returning false when validation fails cancels the click, so the button stays enabled for
        ' a retry.
        scriptBuilder.Append("if (Page_ClientValidate() == false) { return false; }} ")
        ' Change the text of the button
        scriptBuilder.AppendFormat("this.value = '{0}';", Me.WaitText)
        ' Disable the button
        scriptBuilder.Append("this.disabled = true;")
        ' Add the necessary postback client script
        scriptBuilder.Append(Me.Page.GetPostBackEventReference(Me))
        scriptBuilder.Append(";")
        ' Append the output to the button's onclick attribute
        Me.Attributes("onclick") = scriptBuilder.ToString()
        MyBase.OnPreRender(e)
    End Sub
End Class

''' <summary>
''' The link version of the one-click button. WaitText replaces the link's inner HTML, so any markup
''' in it is rendered.
''' </summary>
Public Class OneClickLinkButton
    Inherits System.Web.UI.WebControls.LinkButton

    Private _waitText As String = "Please wait..."

    <Description("The text displayed by the button after it has been clicked."), Category("Appearance"), DefaultValue("Please wait...")> _
    Public Property WaitText() As String
        Get
            Return _waitText
        End Get
        Set(ByVal Value As String)
            _waitText = Value
        End Set
    End Property

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        Dim scriptBuilder As New StringBuilder()
        ' Disable the client-side validation prior to posting back,
        ' or else the Disabled value will cause the postback not to 
        ' register.
        scriptBuilder.Append("if (typeof(Page_ClientValidate) == 'function') { ")
        scriptBuilder.Append("if (Page_ClientValidate() == false) { return false; }} ")
        ' Change the text of the button
        scriptBuilder.AppendFormat("this.innerHTML = '{0}';", Me.WaitText)
        ' Disable the button
        scriptBuilder.Append("this.disabled = true;")
        ' Add the necessary postback client script
        scriptBuilder.Append(Me.Page.GetPostBackEventReference(Me))
        scriptBuilder.Append(";")
        ' Append the output to the button's onclick attribute
        Me.Attributes("onclick") = scriptBuilder.ToString()
        MyBase.OnPreRender(e)
    End Sub
End Class
End Namespace
