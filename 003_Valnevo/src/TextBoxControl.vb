''' <summary>
''' A single-line text editor drawn by hand on the parent's surface, keeping its text in the
''' inherited Name and a selection as the half-open range startChar to endChar, with cursorPos as
''' the caret. Mouse handlers turn points into character indices through getCharPosition, and draw
''' turns indices back into pixel positions through getCharLocation. Both use GDI+ per-character
''' measurement with the same StringFormat that draws the text, so hit testing matches what is
''' shown. Key handlers edit Name only through setValue, which applies the NumericOnly rule, and
''' then raise TextChanged. Each handler ends by invalidating the parent so draw repaints with the
''' new indices.
''' </summary>
Public Class TextBoxControl
    Inherits BaseControl
    'Represents a textbox control.
    Private buttonDown As Boolean
    Private editing As Boolean
    Private startChar As Integer
    Private endChar As Integer
    Private cursorPos As Integer
    Dim fnt As New Font("Arial", 8)
    ''' <summary>
    ''' draw, getCharPosition and getCharLocation all share this one instance, so the centered
    ''' alignment set in draw also shapes the regions the two measuring functions return.
    ''' </summary>
    Dim sf As StringFormat = StringFormat.GenericTypographic

    Event TextChanged(ByVal sender As Object, ByVal Text As String)
    Public NumericOnly As Boolean = False  'When set to true, alpha characeters are not input to the textbox.
    ''' <summary>
    ''' MouseMove orders startChar and endChar around this anchor, so dragging either way from the
    ''' first click keeps startChar no greater than endChar.
    ''' </summary>
    Private centerChar As Integer 'The first character clicked after an exisiting click.
    Private ControlPressed As Boolean 'When set this allows using the conrol key commands in UI.
    Private bShift As Boolean 'Set when the shift key is down.

    Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)

        Me.ClickToFocus = True
        Me.Name = ""
    End Sub
    ''' <summary>
    ''' Draws a rounded box, then the selection highlight and caret when focused, then the centered
    ''' text on top, so the highlight sits behind the glyphs.
    ''' </summary>
    Public Overrides Sub draw(ByVal gr As Graphics)
        MyBase.draw(gr)

        Dim path As New Drawing2D.GraphicsPath
        Dim rad As Integer = 8
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
        ' The four 90 degree arcs run clockwise from the top-left corner, and GraphicsPath joins
        ' consecutive arcs with straight edges to form the top, right and bottom sides.
        path.AddArc(Bounds.X, Bounds.Y, rad, rad, 180, 90)
        path.AddArc(Bounds.X + Bounds.Width - rad, Bounds.Y, rad, rad, 270, 90)
        path.AddArc(Bounds.X + Bounds.Width - rad, Bounds.Y + Bounds.Height - rad, rad, rad, 0, 90)
        path.AddArc(Bounds.X, Bounds.Y + Bounds.Height - rad, rad, rad, 90, 90)
        path.AddLine(Bounds.X, Bounds.Y + Bounds.Height - rad, Bounds.X, CInt(Bounds.Y + rad / 2))
        If Focused Then
            Using p As New Pen(uiElements.ControlSelect, 3)
                gr.DrawPath(p, path)
            End Using
        Else
            Using p As New Pen(Brushes.DimGray, 2)
                gr.DrawPath(p, path)
            End Using
        End If
        ' The border pen is centered on the path, so filling afterwards covers its inner half and
        ' only the outer part of the focus or dim border remains visible.
        gr.FillPath(Brushes.Gray, path)
        gr.DrawPath(uiElements.Shadow, path)

        If Focused Then
            If Name.Length > 0 Then
                Dim rStart As RectangleF = getCharLocation(startChar)
                Dim rEnd As RectangleF = getCharLocation(endChar)


                Dim rCursor As RectangleF = getCharLocation(cursorPos)
                ' The highlight width is rEnd.X minus rStart.X. When startChar equals endChar this
                ' width is zero, so only the caret line shows.
                gr.FillRectangle(uiElements.ControlSelect, rStart.X, Bounds.Y + 3, rEnd.X - rStart.X, Bounds.Height - 6)
                gr.DrawLine(Pens.Black, rCursor.X, Bounds.Y + 3, rCursor.X, Bounds.Bottom - 3)

            Else
                ' With empty text there is nothing to measure, and centered alignment puts the
                ' insertion point at the middle of the box.
                gr.DrawLine(Pens.Black, CInt(Bounds.Width * 0.5) + Bounds.X, Bounds.Y + 3, CInt(Bounds.Width * 0.5) + Bounds.X, Bounds.Bottom - 3)
            End If
        End If
        gr.DrawString(Name, fnt, Brushes.Black, Bounds, sf)
        path.Dispose()
    End Sub
    ''' <summary>
    ''' Returns the index of the character whose measured box contains pt. A point right of the last
    ''' box gives Name.Length, so "abc" gives 3. A point left of the first box, or any point when
    ''' the text is empty, gives 0. Other misses give -1, which the mouse handlers ignore.
    ''' </summary>
    Private Function getCharPosition(ByVal pt As Point) As Integer
        'Find the position of the mouse click.

        Using bmp As New Bitmap(Bounds.Width, Bounds.Height), gr As Graphics = Graphics.FromImage(bmp) 'We don't need an image in a graphics class to measure a string. 
        If Me.Name Is Nothing Then
            Me.Name = ""
        End If
        ' One range per character makes MeasureCharacterRanges return one region per character, so
        ' region index equals string index.
        Dim charRanges(Name.Length - 1) As CharacterRange
        For index As Integer = 0 To Name.Length - 1

            charRanges(index) = New CharacterRange(index, 1)
        Next

        sf.SetMeasurableCharacterRanges(charRanges)
        Dim stringRegions As Region() = gr.MeasureCharacterRanges(Name, fnt, Bounds, sf)
        For index As Integer = 0 To stringRegions.Length - 1
            If stringRegions(index).GetBounds(gr).Contains(pt) Then
                Return index
            End If
        Next
        If stringRegions.Count > 0 Then
            If pt.X > stringRegions(stringRegions.Length - 1).GetBounds(gr).Right Then
                Return stringRegions.Length
            ElseIf pt.X < stringRegions(0).GetBounds(gr).X Then
                Return 0
            End If
        Else
            Return 0
        End If
        Return -1
        End Using
    End Function
    ''' <summary>
    ''' With NumericOnly set, an empty string is accepted so the user can delete every digit. If
    ''' typing "a" into "12" produces "12a", that text is rejected, Name stays unchanged, and
    ''' callers move the caret only on a return of 1.
    ''' </summary>
    Private Function setValue(ByVal txt As String) As Integer
        'Set the text value of the object, only values that pass the validation test are accepted.
        'Returns 1 if the value entered is accepted.
        'Returns -1 if the value is invalid.
        If NumericOnly = False Then
            Name = txt
            Return 1
        End If

        If IsNumeric(txt) Or txt = "" Then
            Name = txt
            Return 1
        Else
            Return -1
        End If

    End Function
    ''' <summary>
    ''' For an index past the last character, returns a box of the same size starting at the last
    ''' character's right edge. For "abc", index 3 therefore puts the caret just after the c.
    ''' </summary>
    Private Function getCharLocation(ByVal index As Integer) As RectangleF
        'Find and return location of a character given the index. 

        Using bmp As New Bitmap(Bounds.Width, Bounds.Height), gr As Graphics = Graphics.FromImage(bmp) 'We don't need an image in a graphics class to measure a string. 
        Dim charRanges(Name.Length - 1) As CharacterRange

        For i As Integer = 0 To Name.Length - 1
            charRanges(i) = New CharacterRange(i, 1)
        Next

        sf.SetMeasurableCharacterRanges(charRanges)
        Dim stringRegions As Region() = gr.MeasureCharacterRanges(Name, fnt, Bounds, sf)

        If index < stringRegions.Length Then
            Return stringRegions(index).GetBounds(gr)
        Else
            Dim r As RectangleF = stringRegions(stringRegions.Length - 1).GetBounds(gr)
            Return New RectangleF(r.Right, r.Top, r.Width, r.Height)
        End If
        End Using

    End Function
    Private Sub uiTextBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If Me.Bounds.Contains(e.Location) Then
            buttonDown = True
            ' A click collapses the selection, caret and drag anchor onto the hit index. A -1
            ' result keeps the previous selection.
            Dim pos As Integer = getCharPosition(e.Location)
            If pos > -1 Then
                startChar = pos
                endChar = pos

                centerChar = pos
                cursorPos = startChar
            End If
            Me.Parent.Invalidate()
        End If
    End Sub
    Private Sub uiTextBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            'While moving the mouse, track the position of the end of the selected region.  
            Dim position As Integer = getCharPosition(e.Location)
            If position > -1 Then
                ' With the anchor at 2, dragging to 5 selects 2 to 5 and dragging to 0 selects 0
                ' to 2. The caret follows the mouse either way.
                If position > centerChar Then
                    startChar = centerChar
                    endChar = position
                Else
                    startChar = position
                    endChar = centerChar
                End If
                cursorPos = position
            End If
            Me.Parent.Invalidate()
        End If
    End Sub
    Private Sub uiTextBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        buttonDown = False
        If editing = False Then
            editing = True
            ' Runs only on the first release: the selection collapses to Name.Length, e.g.
            ' "abc" gives 3, and empty text gives 0.
            startChar = Name.Length
            endChar = startChar
            cursorPos = startChar
        End If
        Me.Parent.Invalidate()
    End Sub
    Private Sub uiTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        ' Typed characters are ignored while Ctrl is held, so Ctrl+C and similar keys reach only
        ' the KeyDown shortcuts and insert no control characters.
        If Me.Focused And Not ControlPressed Then
            e.Handled = True

            If Asc(e.KeyChar) = CInt(Keys.Back) Then
                'Backspace
                If startChar > 0 Or startChar <> endChar Then
                    If startChar = endChar Then
                        If Me.setValue(Me.Name.Remove(startChar - 1, 1)) = 1 Then startChar -= 1
                    Else
                        deleteRange()
                    End If


                    cursorPos = startChar
                    endChar = startChar

                End If
                ' TextChanged is raised on every backspace, even when nothing was removed.
                RaiseEvent TextChanged(Me, Name)
            Else
                ' Typing over a selection replaces it: the range is removed first, and the insert
                ' then goes in at startChar.
                If startChar <> endChar Then
                    Me.deleteRange()
                End If
                ' The caret advances and TextChanged fires only when setValue accepts the text
                ' with the new character.
                If Me.setValue(Me.Name.Insert(startChar, e.KeyChar)) = 1 Then
                    startChar += 1
                    cursorPos = startChar
                    endChar = startChar
                    RaiseEvent TextChanged(Me, Name)
                End If

            End If

        End If
        Me.Parent.Invalidate()
    End Sub

    Private Sub uiTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If Me.Focused Then
            e.Handled = True
            ' Recorded here so KeyPress can suppress typed characters while Ctrl is held. KeyUp
            ' clears it again.
            ControlPressed = e.Control
            If e.KeyCode = Keys.Left Then
                If cursorPos > 0 Then
                    If e.Shift = False Then
                        cursorPos -= 1
                        startChar = cursorPos
                        endChar = startChar
                    Else
                        ' Shift+Left moves whichever end the caret sits on. With a selection from
                        ' 1 to 4 and the caret at 4, endChar becomes 3. With the caret at 1,
                        ' startChar becomes 0.
                        If startChar = cursorPos Then

                            startChar -= 1
                            cursorPos = startChar
                        Else
                            endChar -= 1
                            cursorPos = endChar
                        End If
                    End If
                End If
            ElseIf e.KeyCode = Keys.Right Then
                If cursorPos < Name.Length Then
                    If e.Shift = False Then
                        cursorPos += 1
                        startChar = cursorPos
                        endChar = startChar
                    Else
                        ' Mirrors Shift+Left. A caret on the end side extends the selection to the
                        ' right, and a caret on the start side shrinks it from the left.
                        If cursorPos = endChar Then
                            endChar += 1

                            cursorPos = endChar
                        Else
                            startChar += 1
                            cursorPos = startChar
                        End If
                    End If
                End If
            ElseIf e.KeyCode = Keys.Enter Then
                ' Dropping focus hides the caret in draw, and the Focused checks make the key
                ' handlers ignore later keys.
                Me.Focused = False


            ElseIf e.KeyCode = Keys.Delete Then
                ' Delete removes the character after the caret, or the whole selection if there is
                ' one.
                If startChar < Name.Length And startChar > -1 Then
                    If startChar = endChar Then
                        Me.setValue(Me.Name.Remove(startChar, 1))

                    Else
                        deleteRange()
                    End If
                    cursorPos = startChar

                    RaiseEvent TextChanged(Me, Name)
                End If
            ElseIf e.KeyCode = Keys.C And e.Modifiers = Keys.Control Then
                If endChar <> startChar Then
                    Clipboard.SetText(Me.Name.Substring(startChar, endChar - startChar))

                End If
            ElseIf e.KeyCode = Keys.X And e.Modifiers = Keys.Control Then
                If endChar <> startChar Then
                    Clipboard.SetText(Me.Name.Substring(startChar, endChar - startChar))
                End If
                ' Cut always calls deleteRange. With no selection the range length is zero and the
                ' text stays the same.
                deleteRange()
                cursorPos = startChar
                RaiseEvent TextChanged(Me, Name)
            ElseIf e.KeyCode = Keys.V And e.Modifiers = Keys.Control Then
                If endChar <> startChar Then
                    deleteRange()
                End If
                If Me.setValue(Me.Name.Insert(startChar, Clipboard.GetText)) = 1 Then
                    ' The caret moves past the pasted text only when setValue accepts the result.
                    ' With NumericOnly set, pasting letters leaves the caret at startChar.
                    startChar += Clipboard.GetText.Length
                End If
                endChar = startChar
                cursorPos = startChar
                RaiseEvent TextChanged(Me, Name)
            ElseIf e.KeyCode = Keys.A And e.Modifiers = Keys.Control Then
                ' Select all puts the caret at the start and the selection end at Name.Length.
                startChar = 0
                cursorPos = 0
                endChar = Me.Name.Length
            End If
        End If
        Me.Parent.Invalidate()
    End Sub
    ''' <summary>
    ''' Removes the characters from startChar up to endChar and collapses the selection onto
    ''' startChar. It leaves cursorPos alone, so each caller sets the caret itself.
    ''' </summary>
    Private Sub deleteRange()
        Me.setValue(Me.Name.Remove(startChar, endChar - startChar))
        endChar = startChar
        Me.Parent.Invalidate()
    End Sub
    Private Sub uiTextBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If Me.Focused Then
            e.Handled = True
        End If
        ' Updated whether or not the box is focused, so releasing Ctrl anywhere lets typing reach
        ' KeyPress again.
        ControlPressed = e.Control
    End Sub

    Public Overrides Sub ControlLayout()
    End Sub

End Class
