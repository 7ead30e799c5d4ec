<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TerminalForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents PictureBoxOn As System.Windows.Forms.PictureBox
    Friend WithEvents LabelState As System.Windows.Forms.Label

    'Shows whether the console server is online.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.PictureBoxOn = New System.Windows.Forms.PictureBox()
        Me.LabelState = New System.Windows.Forms.Label()
        Me.PictureBoxOn.Location = New System.Drawing.Point(12, 12)
        Me.PictureBoxOn.Size = New System.Drawing.Size(48, 48)
        Me.PictureBoxOn.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBoxOn.Image = My.Resources.red_light
        Me.LabelState.AutoSize = True
        Me.LabelState.Location = New System.Drawing.Point(72, 30)
        Me.LabelState.Text = "Offline"
        Me.ClientSize = New System.Drawing.Size(220, 72)
        Me.Controls.Add(Me.PictureBoxOn)
        Me.Controls.Add(Me.LabelState)
        Me.Text = "Terminal"
    End Sub
End Class
