''' <summary>
''' Keeps a list of attribute names, each paired with a category, and hands out integer indices for
''' them. initialize fills a separate default list of name/category pairs. The registry starts empty
''' and grows only through registerAttribute, which reuses the existing index when a name is already
''' present. getName, getCategory and getIndex look entries up by position or by name, and they read
''' only the registry, never the default list.
''' </summary>
Public Module AttributeRegistry
    ''' <summary>
    ''' A name's index is its position in this list, so within this module an index stays valid
    ''' because entries are only appended.
    ''' </summary>
    Public registry As New List(Of AttributeAndCategory)
    Public DefaultAttributeCategories As New List(Of AttributeAndCategory)
    ''' <summary>
    ''' Appends without clearing first, so a second call adds each default entry again.
    ''' </summary>
    Public Sub initialize()
        DefaultAttributeCategories.Add(createAttribute("Intensity", AttributeCategory.Primary))
        DefaultAttributeCategories.Add(createAttribute("Color Red", AttributeCategory.Primary))
        DefaultAttributeCategories.Add(createAttribute("Color Green", AttributeCategory.Primary))
        DefaultAttributeCategories.Add(createAttribute("Color Blue", AttributeCategory.Primary))
        DefaultAttributeCategories.Add(createAttribute("Pan", AttributeCategory.Primary))
        DefaultAttributeCategories.Add(createAttribute("Tilt", AttributeCategory.Primary))
        DefaultAttributeCategories.Add(createAttribute("Color Wheel Secondary", AttributeCategory.Image))
        DefaultAttributeCategories.Add(createAttribute("Strobe", AttributeCategory.Image))
        DefaultAttributeCategories.Add(createAttribute("Gobo", AttributeCategory.Image))
        DefaultAttributeCategories.Add(createAttribute("Gobo Rotate", AttributeCategory.Image))
        DefaultAttributeCategories.Add(createAttribute("Gobo Secondary", AttributeCategory.Image))
        DefaultAttributeCategories.Add(createAttribute("Prism", AttributeCategory.Shape))
        DefaultAttributeCategories.Add(createAttribute("Prism Rotate", AttributeCategory.Shape))
        DefaultAttributeCategories.Add(createAttribute("Focus", AttributeCategory.Image))
        DefaultAttributeCategories.Add(createAttribute("Zoom", AttributeCategory.Shape))
        DefaultAttributeCategories.Add(createAttribute("Iris", AttributeCategory.Shape))
        DefaultAttributeCategories.Add(createAttribute("Frost", AttributeCategory.Shape))
        DefaultAttributeCategories.Add(createAttribute("Pan Tilt Speed", AttributeCategory.System))
        DefaultAttributeCategories.Add(createAttribute("Lamp", AttributeCategory.System))
        DefaultAttributeCategories.Add(createAttribute("Control", AttributeCategory.System))
    End Sub
    Enum AttributeCategory
        Primary
        Shape
        Image
        System
    End Enum
    Structure AttributeAndCategory
        Dim Attribute As String
        Dim Category As AttributeCategory
    End Structure
    Private Function createAttribute(ByVal Name As String, ByVal category As AttributeCategory) As AttributeAndCategory
        Dim output As New AttributeAndCategory
        output.Attribute = Name
        output.Category = category
        Return output
    End Function
    ''' <summary>
    ''' Searches linearly for the first matching name. If the name is already there, its old index
    ''' comes back and the category argument is ignored. For example, registering "Pan" as Primary
    ''' and then as Shape returns 0 both times and keeps Primary.
    ''' </summary>
    Public Function registerAttribute(ByVal attr As String, ByVal category As AttributeCategory) As Integer
        For i As Integer = 0 To registry.Count - 1
            If registry(i).Attribute = attr Then Return i
        Next
        registry.Add(createAttribute(attr, category))
        Return registry.Count - 1
    End Function
    Public Function getName(ByVal index As Integer) As String
        ' Indices outside 0 to Count-1 give an empty string instead of throwing.
        If index < registry.Count And index > -1 Then
            Return registry(index).Attribute
        Else
            Return ""
        End If
    End Function
    Public Function getCategory(ByVal index As Integer) As AttributeCategory
        If index < registry.Count And index > -1 Then
            Return registry(index).Category
        Else
            ' Out-of-range indices fall back to Shape, which looks the same as a real Shape entry.
            Return AttributeCategory.Shape
        End If
    End Function
    Public Function getIndex(ByVal attr As String) As Integer
        For i As Integer = 0 To registry.Count - 1
            If attr = registry(i).Attribute Then Return i
        Next
        ' Returned when the name is absent, including when the registry is empty.
        Return -1
    End Function
End Module
