''' <summary>
''' Data object for an effect entry: ids, note, version, checksum, creation time, workflow step and
''' a text payload.
''' </summary>
Public Class RestEffectObject
    Public Property EffectObjectId As Integer
    Public Property EffectId As Integer
    Public Property Note As String
    Public Property Version As Single
    Public Property Checksum As String
    Public Property TimeCreated As Date
    Public Property WorkflowStepId As Integer
    Public Property Payload As String
End Class
