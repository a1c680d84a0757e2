<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnHello = New System.Windows.Forms.Button
        Me.txtName = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'btnHello
        '
        Me.btnHello.Location = New System.Drawing.Point(12, 40)
        Me.btnHello.Name = "btnHello"
        Me.btnHello.Size = New System.Drawing.Size(75, 23)
        Me.btnHello.TabIndex = 1
        Me.btnHello.Text = "Hello"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(12, 12)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(160, 19)
        Me.txtName.TabIndex = 0
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(284, 80)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.btnHello)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
    End Sub
    Friend WithEvents btnHello As System.Windows.Forms.Button
    Friend WithEvents txtName As System.Windows.Forms.TextBox

End Class
