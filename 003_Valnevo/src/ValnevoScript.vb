''' <summary>
''' Declares hook methods a script class may offer; every body, constructor included, is empty, so
''' calls do nothing.
''' </summary>
Public Class ValnevoScript

    Sub New()
        'call super constructor
    End Sub

    Public Sub onExecute()

    End Sub

    Public Sub onFrameChange(ByVal time As Double)

    End Sub

    Public Sub onStartPlayback()

    End Sub

    Public Sub onEndPlayback()

    End Sub

    Public Sub onStartup()

    End Sub

    Public Sub onShutdown()

    End Sub

End Class
