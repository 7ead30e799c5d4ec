Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes one string, so a text-writing method can be passed to Invoke.
    ''' </summary>
    Private Delegate Sub WriteText(text As String)
End Class
