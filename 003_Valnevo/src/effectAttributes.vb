''' <summary>
''' An effect's output for one fixture: one effectAttributeData per attribute type, in the order of
''' the type list they were made from.
''' </summary>
Public Class effectAttributes
    Private attributes As New List(Of effectAttributeData)

    Public Sub New(ByVal types As List(Of Integer))
        For Each t In types
            attributes.Add(New effectAttributeData With {.type = t})
        Next
    End Sub

    ''' <summary>
    ''' Returns the entry itself, so callers change it in place. A type not in the list gives a new
    ''' entry, 0 and add, that is not stored: effectContainer.addAttributes reads both sides for
    ''' every type either has.
    ''' </summary>
    Public Function getAttribute(ByVal type As Integer) As effectAttributeData
        For Each a In attributes
            If a.type = type Then Return a
        Next
        Return New effectAttributeData With {.type = type}
    End Function

    Public Function getAttributeByIndex(ByVal index As Integer) As effectAttributeData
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
    ''' Removes every entry; AttributeNode rebuilds the list from its outputs after this.
    ''' </summary>
    Public Sub Clear()
        attributes.Clear()
    End Sub

    ''' <summary>
    ''' Registers the name with AttributeRegistry and adds its type at the end, unless it is
    ''' already there.
    ''' </summary>
    Public Sub addAttribute(ByVal name As String, ByVal category As AttributeRegistry.AttributeCategory)
        Dim type As Integer = AttributeRegistry.registerAttribute(name, category)
        If Not containsAttribute(type) Then attributes.Add(New effectAttributeData With {.type = type})
    End Sub

    Public Function Clone() As effectAttributes
        Dim c As New effectAttributes(New List(Of Integer))
        For Each a In attributes
            c.attributes.Add(New effectAttributeData With {.type = a.type, .value = a.value, .blendingMode = a.blendingMode})
        Next
        Return c
    End Function
End Class
