' Stand-in for libZPlay's ZPlay player (libZPlay wraps a Windows DLL and is not served here).
' The program only declares one (CueControlsPanel) and never calls it, so it has nothing but New.
Namespace libZPlay

    Public Class ZPlay

        Public Sub New()
        End Sub

    End Class

End Namespace
