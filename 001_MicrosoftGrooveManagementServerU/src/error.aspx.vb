' Code-behind of error.aspx: shows the message of the error that Application_Error saved.
Public Class ErrorPage
    Inherits System.Web.UI.Page

    Protected ErrorMessage As System.Web.UI.WebControls.Literal

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If Not [Global].LastError() Is Nothing Then
            ErrorMessage.Text = [Global].LastError().Message
        End If
    End Sub

End Class
