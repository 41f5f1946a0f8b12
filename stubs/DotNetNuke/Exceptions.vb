' Stand-in for the DotNetNuke portal's module error handling.
Namespace Services.Exceptions

    Public Module Exceptions
        ''' <summary>Shows the exception's message in place of the module, as a portal does.</summary>
        Public Sub ProcessModuleLoadException(ByVal ctrl As Control, ByVal exc As Exception)
            ctrl.Controls.Clear()
            ctrl.Controls.Add(New LiteralControl("<div class=""NormalRed"">" & HttpUtility.HtmlEncode(exc.Message) & "</div>"))
        End Sub
    End Module

End Namespace
