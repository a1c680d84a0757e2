Partial Class DisBuf
#Region "Windows フォーム デザイナで生成されたコード "
	Private Shared m_vb6FormDefInstance As DisBuf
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
	Public WithEvents tmrSleep As System.Windows.Forms.Timer

	Public Shared Property DefInstance() As DisBuf
		Get
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New DisBuf()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As DisBuf)
			m_vb6FormDefInstance = Value
		End Set
	End Property
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tmrSleep = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'tmrSleep
        '
        ' One tick is 100 ms: ssleep(6) after the progress window opens waits half a second, and
        ' VBOPT's sleep time counts in tenths of a second.
        Me.tmrSleep.Enabled = True
        Me.tmrSleep.Interval = 100
        '
        'DisBuf
        '
        Me.ClientSize = New System.Drawing.Size(120, 30)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "DisBuf"
        Me.ShowInTaskbar = False
        Me.Text = "DisBuf"
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
