''' <summary>
''' Empty script hooks for execute, frame change, playback start and end, startup and shutdown.
''' </summary>
Public Class valnevoScript
    Sub onExecute()

    End Sub
    Sub onFrameChange(ByVal time As Double)

    End Sub
    Sub onStartPlayback()

    End Sub
    Sub onEndPlayback()

    End Sub
    Sub onStartup()

    End Sub
    Sub onShutdown()

    End Sub
End Class
