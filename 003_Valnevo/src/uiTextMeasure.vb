''' <summary>
''' Where the characters of a centred one-line text fall, for the older text elements (uiTextBox
''' and uiNumericUpDown), measured as TextBoxControl measures its own text.
''' </summary>
Friend Module uiTextMeasure

    ''' <summary>
    ''' The box of the character at index; an index at or past the end gives a box just right of
    ''' the last character, where the caret sits after it. The text must not be empty.
    ''' </summary>
    Friend Function charLocation(ByVal text As String, ByVal fnt As Font, ByVal bounds As Rectangle, ByVal sf As StringFormat, ByVal index As Integer) As RectangleF
        Dim regions As RectangleF() = charBoxes(text, fnt, bounds, sf)
        If index < regions.Length Then Return regions(index)
        Dim r As RectangleF = regions(regions.Length - 1)
        Return New RectangleF(r.Right, r.Top, r.Width, r.Height)
    End Function

    ''' <summary>
    ''' The index of the character under pt; right of the text gives its length, left of it 0, and
    ''' empty text 0. -1 when pt is beside no character, such as above or below the text.
    ''' </summary>
    Friend Function charPosition(ByVal text As String, ByVal fnt As Font, ByVal bounds As Rectangle, ByVal sf As StringFormat, ByVal pt As Point) As Integer
        Dim regions As RectangleF() = charBoxes(text, fnt, bounds, sf)
        For index As Integer = 0 To regions.Length - 1
            If regions(index).Contains(pt) Then Return index
        Next
        If regions.Length = 0 Then Return 0
        If pt.X > regions(regions.Length - 1).Right Then Return regions.Length
        If pt.X < regions(0).X Then Return 0
        Return -1
    End Function

    Private Function charBoxes(ByVal text As String, ByVal fnt As Font, ByVal bounds As Rectangle, ByVal sf As StringFormat) As RectangleF()
        If text Is Nothing Then text = ""
        Dim ranges(text.Length - 1) As CharacterRange
        For i As Integer = 0 To text.Length - 1
            ranges(i) = New CharacterRange(i, 1)
        Next
        sf.SetMeasurableCharacterRanges(ranges)
        Using bmp As New Bitmap(1, 1), gr As Graphics = Graphics.FromImage(bmp)
            Return gr.MeasureCharacterRanges(text, fnt, bounds, sf).Select(Function(r) r.GetBounds(gr)).ToArray()
        End Using
    End Function

End Module

Partial Public Class uiTextBox
    Private Function getCharLocation(ByVal index As Integer) As RectangleF
        Return charLocation(Name, fnt, Bounds, sf, index)
    End Function
    Private Function getCharPosition(ByVal pt As Point) As Integer
        Return charPosition(Name, fnt, Bounds, sf, pt)
    End Function
End Class

Partial Public Class uiNumericUpDown
    Private Function getCharLocation(ByVal index As Integer) As RectangleF
        Return charLocation(Name, fnt, Bounds, sf, index)
    End Function
    Private Function getCharPosition(ByVal pt As Point) As Integer
        Return charPosition(Name, fnt, Bounds, sf, pt)
    End Function
End Class
