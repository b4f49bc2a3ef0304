''' <summary>
''' A group in a submaster, with the intensity it had when it was added.
''' </summary>
Public Class groupValuePair
    Public Group As Group
    Public Value As Integer

    Public Sub New(ByVal g As Group, ByVal v As Integer)
        Group = g
        Value = v
    End Sub

    ''' <summary>
    ''' The copy shares the Group, which submasters match by reference.
    ''' </summary>
    Public Function Clone() As groupValuePair
        Return New groupValuePair(Group, Value)
    End Function
End Class
