Option Strict Off
Option Explicit On
''' <summary>
''' Hidden form whose timer drives SystemCall.ssleep: while a wait runs (gSleepTime is not 0),
''' each tick advances gSleepTime by one.
''' </summary>
Friend Class DisBuf
	Inherits System.Windows.Forms.Form

    Private Sub tmrSleep_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrSleep.Tick

        ' ssleep sets gSleepTime to 1 when it starts and back to 0 when it ends.
        If gSleepTime <> 0 Then
            gSleepTime = gSleepTime + 1
        End If

    End Sub
End Class
