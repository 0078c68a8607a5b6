''' <summary>
''' Error report dialog: the console puts the report in TxtMessage, where the user can add what
''' they were doing and copy it.
''' </summary>
Public Class FrmError
    Inherits System.Windows.Forms.Form

    Friend WithEvents TxtMessage As System.Windows.Forms.TextBox
    Friend WithEvents ButOK As System.Windows.Forms.Button

    Public Sub New()
        TxtMessage = New System.Windows.Forms.TextBox
        ButOK = New System.Windows.Forms.Button

        TxtMessage.Multiline = True
        TxtMessage.ScrollBars = ScrollBars.Both
        TxtMessage.WordWrap = False
        TxtMessage.Dock = DockStyle.Fill
        ButOK.Text = "OK"
        ButOK.Dock = DockStyle.Bottom
        ButOK.DialogResult = DialogResult.OK

        Me.Text = "BravoBex Error"
        Me.ClientSize = New System.Drawing.Size(520, 360)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.AcceptButton = ButOK
        Me.Controls.Add(TxtMessage)
        Me.Controls.Add(ButOK)
    End Sub
End Class
