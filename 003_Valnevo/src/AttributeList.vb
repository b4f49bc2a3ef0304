''' <summary>
''' A group's attributes, one AttributeData per type, in the order of the type list they were made
''' from. Group indexes several of these lists by position, so entries are only ever added at the
''' end.
''' </summary>
Public Class AttributeList
    Private attributes As New List(Of AttributeData)

    Public Sub New(ByVal types As List(Of Integer))
        For Each t In types
            attributes.Add(New AttributeData(t))
        Next
    End Sub

    ''' <summary>
    ''' Returns the entry itself, so callers change it in place. A type not in the list gives a new
    ''' entry that is not stored: a new Group sets its colour, pan and tilt before it has any types,
    ''' and callers add a type with addAttribute first when it must stay.
    ''' </summary>
    Public Function getAttribute(ByVal type As Integer) As AttributeData
        For Each a In attributes
            If a.type = type Then Return a
        Next
        Return New AttributeData(type)
    End Function

    ''' <summary>
    ''' A position past the end gives an entry that is not stored, as getAttribute does for a
    ''' missing type: Group.setProfile clears its old lists by the new profile's defaults before it
    ''' makes the new lists.
    ''' </summary>
    Public Function getAttributeByIndex(ByVal index As Integer) As AttributeData
        If index >= attributes.Count Then Return New AttributeData(-1)
        Return attributes(index)
    End Function

    Public Function getAttributeCount() As Integer
        Return attributes.Count
    End Function

    Public Function getTypeList() As List(Of Integer)
        Dim lst As New List(Of Integer)
        For Each a In attributes
            lst.Add(a.type)
        Next
        Return lst
    End Function

    Public Function containsAttribute(ByVal type As Integer) As Boolean
        For Each a In attributes
            If a.type = type Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Adds the type at the end, unless it is already there.
    ''' </summary>
    Public Sub addAttribute(ByVal type As Integer)
        If Not containsAttribute(type) Then attributes.Add(New AttributeData(type))
    End Sub

    Public Sub removeAttributeByIndex(ByVal index As Integer)
        attributes.RemoveAt(index)
    End Sub

    Public Sub RemoveAllAttributes()
        attributes.Clear()
    End Sub

    ''' <summary>
    ''' Keeps the same types in the same order, each reset: no keys, value 0, untracked, no palette.
    ''' Group indexes the entries right after clearing them.
    ''' </summary>
    Public Sub Clear()
        For i As Integer = 0 To attributes.Count - 1
            attributes(i) = New AttributeData(attributes(i).type)
        Next
    End Sub

    ''' <summary>
    ''' A deep copy: Group hands clones out from under its lock.
    ''' </summary>
    Public Function Clone() As AttributeList
        Dim c As New AttributeList(New List(Of Integer))
        For Each a In attributes
            Dim copy As New AttributeData(a.type)
            a.CopyTo(copy)
            c.attributes.Add(copy)
        Next
        Return c
    End Function
End Class
