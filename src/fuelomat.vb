'The record that BackgroundWorkerFulomat_DoWork last read from the Fuelomat.
Module fuelomat
    Public FulomatID As String
    Public FulomatPump As Integer
    Public FulomatConnected As Boolean
End Module
