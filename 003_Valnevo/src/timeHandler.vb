''' <summary>
''' Shares a global time value and a stopped-or-playing state program-wide.
''' </summary>
Public Module timeHandler
    Public time As Double
    Public state As playState
    Enum playState
        Stopped
        Playing
    End Enum
End Module
