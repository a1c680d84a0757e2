Partial Class ExecInfo
#Region "Windows フォーム デザイナで生成されたコード "
	Private Shared m_vb6FormDefInstance As ExecInfo
	Private Shared m_InitializingDefInstance As Boolean
	Public Sub New()
		MyBase.New()
		If m_vb6FormDefInstance Is Nothing Then
			If m_InitializingDefInstance Then
				m_vb6FormDefInstance = Me
			End If
		End If
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents lblExecInfo As System.Windows.Forms.Label

	Public Shared Property DefInstance() As ExecInfo
		Get
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New ExecInfo()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As ExecInfo)
			m_vb6FormDefInstance = Value
		End Set
	End Property
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblExecInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblExecInfo
        '
        Me.lblExecInfo.AutoSize = True
        Me.lblExecInfo.Location = New System.Drawing.Point(16, 24)
        Me.lblExecInfo.Name = "lblExecInfo"
        Me.lblExecInfo.Size = New System.Drawing.Size(287, 12)
        Me.lblExecInfo.TabIndex = 0
        '
        'ExecInfo
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(330, 64)
        Me.Controls.Add(Me.lblExecInfo)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ExecInfo"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
