Option Strict Off
Option Explicit On
''' <summary>
''' Progress window shown while the export runs.
''' </summary>
Friend Class ExecInfo
	Inherits System.Windows.Forms.Form

    Private Sub ExecInfo_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        SetFrmLabel(Me, "ExecInfo")
        SetCtlLabel(lblExecInfo, "lblExecInfo")

    End Sub
End Class
