''' <summary>
''' Splash shown while the program starts; it closes itself after a few seconds.
''' </summary>
Public Class FrmSplash
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so the handler can close the form
    ''' directly.
    ''' </summary>
    Private WithEvents CloseTimer As New System.Windows.Forms.Timer

    Public Sub New()
        Dim title As New System.Windows.Forms.Label

        title.Text = "BravoBex" & vbCrLf & "Starting up..."
        title.TextAlign = ContentAlignment.MiddleCenter
        title.Font = New Font("Tahoma", 16)
        title.Dock = DockStyle.Fill

        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New System.Drawing.Size(320, 160)
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.Controls.Add(title)

        ' The timer starts here in the constructor, not on Show, so the three seconds count from
        ' construction.
        CloseTimer.Interval = 3000
        CloseTimer.Enabled = True
    End Sub

    Private Sub CloseTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseTimer.Tick
        ' Stopped first so a second tick cannot call Close again.
        CloseTimer.Enabled = False
        Me.Close()
    End Sub
End Class
