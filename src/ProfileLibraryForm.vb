Public Class ProfileLibraryForm
    Inherits Form

    Public Function RequestShutdown() As MouseEyesManager.ShutdownRequestResult
        Return MouseEyesManager.ShutdownRequestResult.ShutdownExecuted
    End Function
End Class
