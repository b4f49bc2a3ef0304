''' <summary>
''' Lighter form of an effect entry with id, note, version and checksum, and no payload.
''' </summary>
Public Class RestEffectObjectSummary
    Public Property EffectObjectId As Integer
    Public Property Note As String
    Public Property Version As Single
    Public Property Checksum As String
End Class
