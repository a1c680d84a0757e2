''' <summary>
''' The main window.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Greets the user.
    ''' </summary>
    ''' <param name="sender">The button</param>
    ''' <param name="e"></param>
    Private Sub btnHello_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHello.Click
        txtName.Text = "Hello"
    End Sub

End Class
