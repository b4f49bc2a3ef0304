''' <summary>
''' Asset subtype that adds effect identifiers, a category and per-version effect summaries.
''' </summary>
Public Class RestEffect
   Inherits RestAsset
   Public Property EffectId As Integer
   Public Property EffectTypeId As Integer
   Public Property Category As String
   Public Property EffectObjects As List(Of RestEffectObjectSummary)
End Class
