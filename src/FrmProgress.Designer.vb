<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmProgress
    Inherits System.Windows.Forms.Form

    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar

    'Shows the progress of a long scan of the transaction folder.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.ProgressBar.Location = New System.Drawing.Point(12, 12)
        Me.ProgressBar.Size = New System.Drawing.Size(360, 23)
        Me.ClientSize = New System.Drawing.Size(384, 47)
        Me.Controls.Add(Me.ProgressBar)
        Me.Text = "Progress"
    End Sub
End Class
