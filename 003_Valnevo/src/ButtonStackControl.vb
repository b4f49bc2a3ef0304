''' <summary>
''' Shows one ButtonControl per item of a list, arranges them in rows inside its bounds, and reports
''' clicks in terms of the items. setList rebuilds the buttons, hooks each one's MouseClick to
''' onClick, then calls Layout and raises ListChanged. ControlLayout sizes and wraps the buttons and
''' sets Height to fit them. Buttons are matched to objectList by index, so button i stands for
''' objectList(i). A right click stores the item in contextItem and opens buttonContextMenu, which
''' must be assigned before then.
''' </summary>
Public Class ButtonStackControl(Of objectType)
    Inherits BaseControl

    Private buttonDown As Boolean
    Public buttonUpResource As String
    Public buttonDownResource As String

    Public bgColor As Color = Color.Gray

    Public itemHeight As Integer = 25
    ''' <summary>
    ''' Holds the caller's list itself, not a copy. ControlLayout and onClick index it in step with
    ''' buttons, so it must keep the length it had when setList ran.
    ''' </summary>
    Public objectList As List(Of objectType)
    Public buttons As New List(Of ButtonControl)
    Public singleColumn As Boolean = False
    Public minimumButtonWidth As Integer = 80

    Public Event ListChanged()
    Public Event ButtonClicked(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public buttonContextMenu As ContextMenuStrip

    Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)
    End Sub

    Public Sub setList(objectList As List(Of objectType))
        Me.objectList = objectList

        ' Old buttons are unhooked and taken out of uiControls before the list is cleared, so
        ' discarded buttons no longer reach onClick or stay among the child controls.
        For Each b In buttons
            RemoveHandler b.MouseClick, AddressOf onClick
            uiControls.Remove(b)
        Next
        buttons.Clear()

        Dim i = 0
        For Each o In objectList
            i = i + 1
            ' Binding paths are numbered from 1, so the third item gets the suffix "3".
            Dim newButton As New ButtonControl(Parent, BindingPath.Append(i.ToString))
            AddHandler newButton.MouseClick, AddressOf onClick
            buttons.Add(newButton)
            uiControls.Add(newButton)
        Next
        Layout()
        RaiseEvent ListChanged()
    End Sub

    Public contextItem As objectType

    Public Overrides Sub ControlLayout()
        If buttons.Count > 0 Then
            Dim padding As Integer = 3
            Dim CurrentRegion As New Point(Bounds.X, Bounds.Y + padding)
            For i = 0 To buttons.Count - 1
                CurrentRegion.X = CurrentRegion.X + padding
                ' Labels are read again from ToString on every layout, so a changed item shows its
                ' new text at the next layout.
                buttons(i).Name = objectList(i).ToString
                If singleColumn Then
                    buttons(i).Width = Bounds.Width - padding * 2
                Else
                    ' The number of columns is how many minimum-width buttons fit, with at least
                    ' one. For example, width 250 and minimum 80 gives Floor(3.125) = 3 columns,
                    ' and each button is (250 - 4*3) / 3 = 79.33, stored as 79.
                    Dim buttonCount As Integer = Math.Floor(Bounds.Width / minimumButtonWidth)
                    If buttonCount = 0 Then buttonCount = 1
                    buttons(i).Width = (Bounds.Width - (buttonCount + 1) * padding) / buttonCount
                End If

                buttons(i).Height = itemHeight
                ' X has already had the padding added, so with three 79-wide buttons the fourth
                ' starts at offset 249, overflows the right edge and wraps to a new row at
                ' Bounds.X + padding.
                If buttons(i).Bounds.Width + CurrentRegion.X > Bounds.Right Then
                    CurrentRegion = New Point(Bounds.X + padding, CurrentRegion.Y + buttons(i).Bounds.Height + padding)
                End If
                buttons(i).Location = CurrentRegion
                CurrentRegion.X = CurrentRegion.X + buttons(i).Bounds.Width
            Next
            ' The control grows or shrinks to the bottom of the last button plus one padding. With
            ' no buttons, Height is left as it was.
            Height = buttons(buttons.Count - 1).Bounds.Bottom - Bounds.Y + padding
        End If
    End Sub

    Private Sub onClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            For i = 0 To buttons.Count - 1
                If buttons(i) Is sender Then
                    ' The bound item, not the button, is passed as the event's sender.
                    RaiseEvent ButtonClicked(objectList(i), e)
                End If
            Next
        ElseIf e.Button = MouseButtons.Right Then
            Dim item = buttons.IndexOf(sender)
            contextItem = objectList(item)
            ' The mouse location is in Parent's coordinates, so it is mapped through Parent to
            ' open the menu at the click point on screen.
            buttonContextMenu.Show(Parent.PointToScreen(e.Location))
        End If
    End Sub

    Public Overrides Sub draw(gr As Graphics)
        MyBase.draw(gr)
    End Sub

    Private Sub uiButtonStack_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Only tracks the pressed state and repaints this control's area of the parent. Nothing
        ' else in this class reads buttonDown.
        If Bounds.Contains(e.Location) And Enabled And Visible Then
            buttonDown = True
            Parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub uiButtonStack_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        If Enabled And Visible And buttonDown Then
            buttonDown = False
            Parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub uiButtonStack_Resized(sender As Object, e As EventArgs) Handles MyBase.Resized
        Layout()
    End Sub

End Class
