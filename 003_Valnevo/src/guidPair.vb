''' <summary>
''' Pairs an old Guid with a new Guid in two public fields.
''' </summary>
Public Class guidPair
    Public oldGUID, newGUID As Guid
End Class
