''' <summary>
''' Pairs a CommandMarker with its index, screen rectangle and selection flag.
''' </summary>
Public Class markerContainer
    Public index As Integer
    Public bounds As Rectangle
    Public marker As CommandMarker
    Public selected As Boolean

    Public Sub New(marker As CommandMarker)
        Me.marker = marker
    End Sub
End Class
