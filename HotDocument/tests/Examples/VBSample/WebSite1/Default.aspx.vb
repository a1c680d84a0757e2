Partial Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Load handler; the export lists this code-behind file as a form.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblHello.Text = "Hello"
    End Sub
End Class
