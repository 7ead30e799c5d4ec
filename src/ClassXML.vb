'The hello that BackgroundWorker2_DoWork serialises when CheckPointCheck is set.
Public Class ClassXML
    Public Class Connection
        Public application As String
        Public Password_enable As Boolean
        Public Password As String
    End Class
End Class
