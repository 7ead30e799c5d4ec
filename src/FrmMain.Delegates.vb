Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes one string, so a text-writing method can be passed to Invoke.
    ''' </summary>
    Private Delegate Sub WriteText(text As String)

    ''' <summary>
    ''' Takes no parameters; it is invoked with Sub() lambdas.
    ''' </summary>
    Private Delegate Sub WriteTextSafe()
End Class
