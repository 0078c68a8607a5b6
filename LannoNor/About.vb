''' <summary>
''' About box: program name, version and the licence the core holds.
''' </summary>
Public Class About
    Inherits System.Windows.Forms.Form

    Friend LblInfo As New System.Windows.Forms.Label

    Public Sub New()
        Dim ok As New System.Windows.Forms.Button

        LblInfo.Dock = DockStyle.Fill
        LblInfo.TextAlign = ContentAlignment.MiddleCenter
        ok.Text = "OK"
        ok.Dock = DockStyle.Bottom
        ok.DialogResult = DialogResult.OK

        Me.Text = "About BravoBex"
        Me.ClientSize = New System.Drawing.Size(320, 160)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.AcceptButton = ok
        Me.Controls.Add(LblInfo)
        Me.Controls.Add(ok)
    End Sub

    ''' <summary>
    ''' Shows the box modally. The password is never shown.
    ''' </summary>
    Public Sub ShowAbout(ByVal licenseID As String, ByVal password As String)
        LblInfo.Text = "BravoBex" & vbCrLf & "Version " & Application.ProductVersion & vbCrLf & "License ID: " & licenseID
        Me.ShowDialog()
    End Sub
End Class
