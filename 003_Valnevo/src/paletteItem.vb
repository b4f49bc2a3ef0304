Public Class paletteItem

    Public ID As Guid
    Public GroupID As Guid
    Public value As Integer
    Public Type As Integer
    Public Name As String
    Public Parent As palette

    Public Sub New(ByVal strName As String, ByVal gID As Guid, ByVal inValue As Integer, ByVal t As Integer, ByVal prnt As palette)
        value = inValue
        Name = strName
        ' Each item built with this constructor gets a fresh ID, which clone then overwrites.
        ID = Guid.NewGuid()
        GroupID = gID
        Type = t
        Parent = prnt
    End Sub

    ''' <summary>
    ''' ID, GroupID, value and Type stay at their defaults here.
    ''' </summary>
    Public Sub New(ByVal strName As String, ByVal prnt As palette)
        Name = strName
        Parent = prnt
    End Sub


    ''' <summary>
    ''' Creates a new palette item based on the values of this one
    ''' </summary>
    ''' <returns>The cloned item</returns>
    ''' <remarks></remarks>
    Public Function clone(ByVal newParent As palette) As paletteItem
        ' The copy keeps the original ID, so lookups by item ID match both.
        Return New paletteItem(Name, GroupID, value, Type, newParent) With {.ID = ID}
    End Function

End Class
