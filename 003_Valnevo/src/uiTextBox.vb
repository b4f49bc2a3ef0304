' A single-line text entry control that draws itself on its owning container and stores its text
' in Name. Three character indices drive editing: startChar and endChar bound the selection and
' cursorPos marks which end the cursor sits on. The mouse and key handlers move these indices, and
' draw turns them into screen positions through getCharLocation. Every change to the text goes
' through setValue, which can reject non-numeric input. Most handlers finish with
' Parent.Invalidate so the container repaints the new state.
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Security.Permissions

Partial Public Class uiTextBox
    Inherits uiControl
    ''' <summary>
    ''' Raised with the current text after backspace, delete, cut, paste or an accepted typed
    ''' character; backspace raises it even when nothing was removed.
    ''' </summary>
    Public Shadows Event TextChanged(ByVal Text As String)

    Public Sub New(ByVal owner As container)
        MyBase.new(owner)
    End Sub

    Private fnt As Font = New Font("Arial", 8)
    Private sf As StringFormat = StringFormat.GenericTypographic

    ''' <summary>
    ''' When True, setValue accepts only text that IsNumeric approves or the empty string.
    ''' </summary>
    Public NumericOnly As Boolean = False

    Dim buttonDown As Boolean

    Public Overrides Sub draw(ByVal gr As System.Drawing.Graphics)
        MyBase.draw(gr)
        Dim gp As GraphicsPath = New GraphicsPath
        Dim CornerSize As Integer = 8

        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        ' The four 8-pixel corner arcs run clockwise from the top-left; with X=10 and Width=100,
        ' the top-right arc starts at x=102.
        gp.AddArc(Bounds.X, Bounds.Y, CornerSize, CornerSize, 180, 90)
        gp.AddArc(Bounds.X + Bounds.Width - CornerSize, Bounds.Y, CornerSize, CornerSize, 270, 90)
        gp.AddArc(Bounds.X + Bounds.Width - CornerSize, Bounds.Y + Bounds.Height - CornerSize, CornerSize, CornerSize, 0, 90)
        gp.AddArc(Bounds.X, Bounds.Y + Bounds.Height - CornerSize, CornerSize, CornerSize, 90, 90)
        gp.AddLine(Bounds.X, Bounds.Y + Bounds.Height - CornerSize, Bounds.X, CInt(Bounds.Y + (CornerSize / 2)))

        If Focused Then
            Using p As New Pen(uiElements.ControlSelect, 3)
                gr.DrawPath(p, gp)
            End Using
        Else
            Using p As New Pen(Brushes.DimGray, 2)
                gr.DrawPath(p, gp)
            End Using
        End If
        ' The fill is drawn after the border and covers the inner half of its stroke, so only the
        ' outer part of the focus or grey outline shows.
        gr.FillPath(Brushes.Gray, gp)
        gr.DrawPath(uiElements.Shadow, gp)

        If Focused Then
            ' With empty text, the cursor is drawn at the horizontal centre to match the centred
            ' text alignment.
            If Name.Length > 0 Then
                Dim startRect As RectangleF = getCharLocation(startChar)
                Dim endRect As RectangleF = getCharLocation(endChar)
                Dim cursorRect As RectangleF = getCharLocation(cursorPos)
                ' The highlight width is the x distance between the start and end character
                ' positions, so it is zero when nothing is selected; it is inset 3 pixels top and
                ' bottom.
                gr.FillRectangle(uiElements.ControlSelect, startRect.X, Bounds.Y + 3, endRect.X - startRect.X, Bounds.Height - 6)
                gr.DrawLine(Pens.Black, cursorRect.X, Bounds.Y + 3, cursorRect.X, Bounds.Bottom - 3)
            Else
                gr.DrawLine(Pens.Black, CInt(Bounds.Width * 0.5) + Bounds.X, Bounds.Y + 3, CInt(Bounds.Width * 0.5) + Bounds.X, Bounds.Bottom - 3)
            End If
        End If

        gr.DrawString(Name, fnt, Brushes.Black, Bounds, sf)
        gp.Dispose()
    End Sub

    Private editing As Boolean

    Private startChar As Integer
    Private endChar As Integer
    Private cursorPos As Integer

    ''' <summary>
    ''' Returns 1 when the text is stored and -1 when it is rejected; callers move the cursor only
    ''' on 1. For example, with NumericOnly set and Name "12", typing "a" gives "12a", which is
    ''' rejected, and Name stays "12".
    ''' </summary>
    Private Function setValue(ByVal txt As String) As Integer
        If NumericOnly = False Then
            Name = txt
            Return 1
        Else
            If IsNumeric(txt) Or txt = "" Then
                Name = txt
                Return 1
            Else
                Return -1
            End If
        End If
    End Function

    Private Sub uiTextBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Bounds.Contains(e.Location) Then

            buttonDown = True
            ' A result of -1 means the point maps to no character, and the selection is left as it
            ' was.
            Dim c As Integer = getCharPosition(e.Location)
            If c > -1 Then
                startChar = c
                endChar = c
                cursorPos = startChar
            End If

            Parent.Invalidate()
        End If
    End Sub

    Private Sub uiTextBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        buttonDown = False
        ' The first release places the cursor after the last character with nothing selected; once
        ' editing is set, releases keep the positions set on the press.
        If Not editing Then
            editing = True
            startChar = Name.Length
            endChar = startChar
            cursorPos = startChar
        End If

        Parent.Invalidate()
    End Sub

    ''' <summary>
    ''' Tracks Ctrl from KeyDown and KeyUp so that KeyPress does not insert the characters produced
    ''' by Ctrl shortcuts.
    ''' </summary>
    Private ControlPressed As Boolean

    Private Sub uiTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If Focused And Not ControlPressed Then

            e.Handled = True
            ' Character code 8 is backspace. With no selection it removes the character before
            ' startChar: with "abc" and the cursor at 2, the result is "ac" and the cursor moves
            ' to 1.
            If Asc(e.KeyChar) = 8 Then
                ' At position 0 with no selection there is nothing before the cursor, so nothing
                ' is removed.
                If startChar > 0 Or startChar <> endChar Then
                    If startChar = endChar Then
                        If setValue(Name.Remove(startChar - 1, 1)) = 1 Then startChar -= 1
                    Else
                        deleteRange()
                    End If
                    cursorPos = startChar
                    endChar = startChar
                End If

                RaiseEvent TextChanged(Name)
            Else
                ' A typed character replaces the selection. With "hello" and 1..3 selected, typing
                ' "X" first gives "hlo", then "hXlo", and the cursor moves to 2.
                If startChar <> endChar Then deleteRange()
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

    Private bShift As Boolean

    Private Sub uiTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If Focused Then
            e.Handled = True

            ' KeyDown fires before KeyPress, so the Ctrl state is recorded here in time for
            ' KeyPress to check it.
            ControlPressed = e.Control

            ' Without Shift, the selection collapses one place left of the cursor. With Shift, the
            ' selection end that the cursor sits on moves. For example, start 2, end 4 and cursor
            ' 4 becomes end 3. When nothing is selected, start moves and the selection grows to
            ' the left.
            If e.KeyCode = Keys.Left Then
                If cursorPos > 0 Then
                    If Not e.Shift Then
                        cursorPos -= 1
                        startChar = cursorPos
                        endChar = startChar
                    Else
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
                    If Not e.Shift Then
                        cursorPos += 1
                        startChar = cursorPos
                        endChar = startChar
                    Else
                        ' With the cursor on the end, the selection grows to the right; otherwise
                        ' its start moves right and the selection shrinks.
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
                ' Removes the character at startChar, or the whole selection when there is one.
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
                If Not endChar = startChar Then
                    Clipboard.SetText(Name.Substring(startChar, endChar - startChar))
                End If
            ElseIf e.KeyCode = Keys.X And e.Modifiers = Keys.Control Then
                If Not endChar = startChar Then
                    Clipboard.SetText(Name.Substring(startChar, endChar - startChar))
                End If
                ' With nothing selected, deleteRange removes zero characters, but TextChanged is
                ' still raised.
                deleteRange()
                cursorPos = startChar

                RaiseEvent TextChanged(Name)
            ElseIf e.KeyCode = Keys.V And e.Modifiers = Keys.Control Then
                If Not endChar = startChar Then
                    deleteRange()
                End If
                ' Pasted text goes in at startChar, and the cursor advances by its length only
                ' when setValue accepts the result.
                If setValue(Name.Insert(startChar, Clipboard.GetText)) = 1 Then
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
    ''' Removes the characters from startChar up to but not including endChar, then collapses the
    ''' selection onto startChar; it expects startChar to be no greater than endChar.
    ''' </summary>
    Private Sub deleteRange()
        setValue(Name.Remove(startChar, endChar - startChar))
        endChar = startChar
        Parent.Invalidate()
    End Sub

    Private Sub uiTextBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Focused Then e.Handled = True

        ' Clears ControlPressed once Ctrl is released, so later letters reach KeyPress again.
        ControlPressed = e.Control
    End Sub


End Class
