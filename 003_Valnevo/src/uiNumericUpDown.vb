' A single-line text box drawn by hand onto its parent, whose text is stored in Name and edited
' through mouse and keyboard handlers. The selection is the range startChar to endChar, with
' cursorPos sitting at one end of it. Each edit builds a candidate string and passes it to
' setValue, which may reject it when NumericOnly is set. Key handlers update the indices and raise
' TextChanged. Every handler finishes by invalidating Parent so that draw repaints the box, the
' selection highlight and the caret from those indices.
Partial Public Class uiNumericUpDown
    Inherits uiControl

    ''' <summary>
    ''' Set while the mouse is held over the box and cleared on release.
    ''' </summary>
    Dim buttonDown As Boolean
    ''' <summary>
    ''' Set on the first mouse release so that only that release moves the caret to the end of the
    ''' text.
    ''' </summary>
    Dim editing As Boolean
    ''' <summary>
    ''' Selection runs from startChar (inclusive) to endChar (exclusive); the key handlers keep
    ''' startChar &lt;= endChar, which Substring and Remove rely on.
    ''' </summary>
    Dim startChar As Integer
    Dim endChar As Integer
    ''' <summary>
    ''' Caret index, always equal to startChar or endChar, so Shift+arrow can tell which end of the
    ''' selection to move.
    ''' </summary>
    Dim cursorPos As Integer

    Dim fnt As Font = New Font("Arial", 8)
    Dim sf As StringFormat = StringFormat.GenericTypographic

    Public Event TextChanged(ByVal Text As String)
    ''' <summary>
    ''' When True, setValue accepts only strings that IsNumeric approves, plus the empty string.
    ''' </summary>
    Public NumericOnly As Boolean = False

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)

    End Sub


    ''' <summary>
    ''' Mirrors the Ctrl key from KeyDown and KeyUp so that KeyPress does not insert the characters
    ''' produced by Ctrl shortcuts.
    ''' </summary>
    Dim ControlPressed As Boolean
    Dim bShift As Boolean
    ''' <summary>
    ''' Paints a rounded outline with a focus-dependent border, then a gray fill, then the shadow
    ''' outline, then the selection and caret, and the centred text last so it sits above the
    ''' highlight.
    ''' </summary>
    Public Overrides Sub draw(ByVal gr As System.Drawing.Graphics)
        MyBase.draw(gr)

        Dim path As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath

        Dim roundRad As Integer = 8

        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        ' Four corner arcs of diameter 8 go clockwise from the top-left, and AddLine joins the
        ' bottom-left arc back up the left edge.
        path.AddArc(Bounds.X, Bounds.Y, roundRad, roundRad, 180, 90)
        path.AddArc(Bounds.X + Bounds.Width - roundRad, Bounds.Y, roundRad, roundRad, 270, 90)
        path.AddArc(Bounds.X + Bounds.Width - roundRad, Bounds.Y + Bounds.Height - roundRad, roundRad, roundRad, 0, 90)
        path.AddArc(Bounds.X, Bounds.Y + Bounds.Height - roundRad, roundRad, roundRad, 90, 90)
        path.AddLine(Bounds.X, Bounds.Y + Bounds.Height - roundRad, Bounds.X, CInt(Bounds.Y + roundRad / 2))

        If Focused Then
            Using focusPen As New Pen(uiElements.ControlSelect, 3)
                gr.DrawPath(focusPen, path)
            End Using
        Else
            Using borderPen As New Pen(Brushes.DimGray, 2)
                gr.DrawPath(borderPen, path)
            End Using
        End If

        gr.FillPath(Brushes.Gray, path)
        gr.DrawPath(uiElements.Shadow, path)

        If Focused Then

            If Name.Length > 0 Then

                Dim startLoc As RectangleF = getCharLocation(startChar)
                Dim endLoc As RectangleF = getCharLocation(endChar)
                Dim cursorLoc As RectangleF = getCharLocation(cursorPos)

                ' The highlight spans the x positions of the two selection ends and is inset 3 px
                ' from the top and bottom edges.
                gr.FillRectangle(uiElements.ControlSelect, startLoc.X, Bounds.Y + 3, endLoc.X - startLoc.X, Bounds.Height - 6)

                gr.DrawLine(Pens.Black, cursorLoc.X, Bounds.Y + 3, cursorLoc.X, Bounds.Bottom - 3)

            Else

                ' With no text there is nothing to measure, so the caret is drawn at the
                ' horizontal centre, where centred text would begin.
                gr.DrawLine(Pens.Black, CInt(Bounds.Width * 0.5) + Bounds.X, Bounds.Y + 3, CInt(Bounds.Width * 0.5) + Bounds.X, Bounds.Bottom - 3)

            End If

        End If

        gr.DrawString(Name, fnt, Brushes.Black, Bounds, sf)

        path.Dispose()

    End Sub

    ''' <summary>
    ''' Returns 1 and stores txt when accepted, or -1 and leaves Name unchanged. For example, with
    ''' NumericOnly set, "12a" returns -1 while "" is accepted so the field can be cleared.
    ''' </summary>
    Private Function setValue(ByVal txt As String) As Integer

        If Not NumericOnly Then

            Name = txt

            Return 1

        ElseIf IsNumeric(txt) Or txt = "" Then

            Name = txt

            Return 1

        Else

            Return -1

        End If

    End Function

    Private Sub uiNumericUpDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown

        If Bounds.Contains(e.Location) Then


            buttonDown = True

            Dim charPos As Integer = getCharPosition(e.Location)

            ' A result of -1 is treated as "no character here", so the previous selection is kept.
            If charPos > -1 Then
                startChar = charPos
                endChar = charPos
                cursorPos = startChar
            End If

            Parent.Invalidate()

        End If

    End Sub
    Private Sub uiNumericUpDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        buttonDown = False

        ' On the first release, the caret goes after the last character, e.g. 3 for "123" and 0
        ' for "".
        If Not editing Then
            editing = True
            startChar = Name.Length
            endChar = startChar
            cursorPos = startChar
        End If

        Parent.Invalidate()

    End Sub

    Private Sub uiNumericUpDown_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        If Focused And Not ControlPressed Then

            ' Marked handled so the base control does not process the key as well; when the edit
            ' is rejected, Name simply stays as it was.
            e.Handled = True

            If Asc(e.KeyChar) = 8 Then

                ' Backspace with a collapsed caret removes the character before it. For example,
                ' "123" with the caret at 2 becomes "13" with the caret at 1. A selection is
                ' deleted even when it starts at 0.
                If startChar > 0 Or startChar <> endChar Then
                    If startChar = endChar Then
                        If setValue(Name.Remove(startChar - 1, 1)) = 1 Then
                            startChar -= 1
                        End If
                    Else
                        deleteRange()
                    End If
                    cursorPos = startChar
                    endChar = startChar
                End If

                RaiseEvent TextChanged(Name)

            Else

                ' Typing over a selection first deletes it, so with NumericOnly a rejected
                ' keystroke still leaves the selection removed.
                If Not startChar = endChar Then
                    deleteRange()
                End If

                '****Main Function****
                If setValue(Name.Insert(startChar, e.KeyChar)) = 1 Then
                    startChar += 1
                    cursorPos = startChar
                    endChar = startChar

                    RaiseEvent TextChanged(Name)
                End If

            End If

        End If

        Parent.Invalidate()

    End Sub
    Private Sub uiNumericUpDown_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        If Focused Then

            e.Handled = True
            ' Recorded before the Ctrl+letter checks so that the KeyPress that follows is skipped.
            ControlPressed = e.Control
            If e.KeyCode = Keys.Left Then
                '****Main Function****
                If cursorPos > 0 Then
                    If Not e.Shift Then
                        cursorPos -= 1
                        startChar = cursorPos
                        endChar = startChar
                    Else
                        ' With Shift held, the end the caret sits on moves. For example, with the
                        ' selection 1..3 and the caret at 3, Shift+Left gives 1..2 with the caret
                        ' at 2. A collapsed selection grows to the left.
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
                '****Main Function****
                If cursorPos < Name.Length Then
                    If Not e.Shift Then
                        cursorPos += 1
                        startChar = cursorPos
                        endChar = startChar
                    Else
                        ' After Ctrl+A the caret is at 0, not at endChar, so Shift+Right shrinks
                        ' the selection from its start.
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

                Focused = False

            ElseIf e.KeyCode = Keys.Delete Then

                If startChar < Name.Length Then
                    If startChar = endChar Then
                        setValue(Name.Remove(startChar, 1))
                    Else
                        deleteRange()
                    End If
                    cursorPos = startChar

                    RaiseEvent TextChanged(Name)
                End If

            ElseIf e.KeyCode = Keys.C And e.Modifiers = Keys.Control Then

                '****Main Function****
                If endChar <> startChar Then
                    ' Substring takes a length, so endChar - startChar is the number of selected
                    ' characters.
                    Clipboard.SetText(Name.Substring(startChar, endChar - startChar))
                End If

            ElseIf e.KeyCode = Keys.X And e.Modifiers = Keys.Control Then

                '****Main Function****
                If endChar <> startChar Then
                    Clipboard.SetText(Name.Substring(startChar, endChar - startChar))
                End If

                deleteRange()
                cursorPos = startChar

                RaiseEvent TextChanged(Name)

            ElseIf e.KeyCode = Keys.V And e.Modifiers = Keys.Control Then

                '****Main Function****

                If endChar <> startChar Then
                    deleteRange()
                End If

                If setValue(Name.Insert(startChar, Clipboard.GetText)) = 1 Then
                    ' The caret moves past the pasted text only when setValue accepted the
                    ' insertion; otherwise it stays at startChar.
                    startChar += Clipboard.GetText.Length
                End If
                endChar = startChar
                cursorPos = startChar

                RaiseEvent TextChanged(Name)

            ElseIf e.KeyCode = Keys.A And e.Modifiers = Keys.Control Then

                startChar = 0
                cursorPos = 0
                endChar = Name.Length

            End If

        End If

        Parent.Invalidate()

    End Sub

    ''' <summary>
    ''' Removes the characters from startChar up to endChar and collapses the selection to
    ''' startChar, whether or not setValue accepted the result. For example, "12345" with selection
    ''' 1..3 becomes "145".
    ''' </summary>
    Private Sub deleteRange()

        setValue(Name.Remove(startChar, endChar - startChar))
        endChar = startChar

        Parent.Invalidate()

    End Sub

    Private Sub uiNumericUpDown_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If Focused Then
            e.Handled = True
        End If
        ' Updated even when the box is unfocused, so releasing Ctrl re-enables typed input.
        ControlPressed = e.Control
    End Sub

End Class
