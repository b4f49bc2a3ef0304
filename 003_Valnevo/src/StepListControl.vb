' Shows the steps of a StepEffectCore as a scrolling list of rounded rows, and lets the user
' select, double-click, right-click or drag rows to reorder them. RefreshList rebuilds the rows
' from the core's steps, and buildBounds stacks them top to bottom and sizes the scroll bar. The
' paint and mouse handlers then work from those bounds. Bounds are kept unscrolled, so each mouse
' handler shifts either the point or the bounds by vScrollBar.scrollPos before testing.
' setStepEffect must run before RefreshList or any drag, because both read the core.
Imports System.Drawing.Drawing2D

Public Class StepListControl
    Inherits Container

    Dim refreshCount As Integer
    ''' <summary>
    ''' Holds one entry per visible row, in display order. The bounds are in content coordinates,
    ''' before scrolling.
    ''' </summary>
    Dim stepList As New List(Of stepContainter)
    Dim steps As StepEffectCore
    Dim lineHeight As Integer = 20
    Dim edgeMargin As Integer = 15
    Dim files As FileIO
    ''' <summary>
    ''' Holds -1 when no row is grabbed; otherwise it is the index of the row pressed in MouseDown.
    ''' </summary>
    Dim dragIndex As Integer = -1
    ''' <summary>
    ''' Holds the pointer's position relative to the grabbed row's top-left corner, so the row keeps
    ''' its grab point while it follows the mouse.
    ''' </summary>
    Dim dragOffset As Point
    Public selectedIndex As Integer = 0

    Public Event changeSelection(ByVal index As Integer)
    Public Event doubleClickStep(ByVal index As Integer)
    Dim context As New ContextMenu
    Dim newContext As New ContextMenu

    Dim isDrag As Boolean
    ''' <summary>
    ''' Holds the MouseDown position in control coordinates. MouseUp compares against it to tell a
    ''' click from a drag, and deleteCuelist uses it to find the row.
    ''' </summary>
    Dim hitPos As Point

    ''' <summary>
    ''' This is a structure, so reading an entry from stepList gives a copy, and every change has to
    ''' be written back with stepList.Item(i) = item.
    ''' </summary>
    Structure stepContainter
        Dim name As String
        Dim bounds As Rectangle
        Dim id As System.Guid
    End Structure

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MyBase.ContainerType = Valnevo.Container.PanelTypes.ShowList
        ' Turning on resize redraw together with double buffering keeps the many repaints during a
        ' drag from flickering.
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        context.MenuItems.Add("Edit Step")
        AddHandler context.MenuItems(0).Click, AddressOf editStep
        MyBase.ignoreAutoRedraw = True
    End Sub

    Sub setStepEffect(ByVal steps As StepEffectCore)
        Me.steps = steps
        Me.RefreshList()
    End Sub


    ''' <summary>
    ''' Clears and rebuilds the rows from steps.steps, then lays them out. The inner search skips
    ''' any id that is already listed, so duplicate ids produce a single row. A step named Intro
    ''' with length 4 and fadeOut 2 is labelled "Intro - Length: 4  Fade: 2".
    ''' </summary>
    Public Sub RefreshList()
        stepList.Clear()
        Dim b = edgeMargin
        ' sortList makes this same call after clearing steps.steps.
        steps.setInputValues(0, 1, False)

        For i = 0 To steps.steps.Count - 1
            Dim stepID As System.Guid = steps.steps.Item(i).id
            Dim containterExists As Boolean = False
            For c = 0 To stepList.Count - 1
                If stepList.Item(c).id = stepID Then
                    containterExists = True
                    Exit For
                End If
            Next
            If containterExists = False Then
                Dim layer As New stepContainter()
                layer.name = steps.steps(i).name & " - Length: " & steps.steps(i).length & "  Fade: " & steps.steps(i).fadeOut
                layer.id = steps.steps(i).id
                stepList.Add(layer)
            End If
        Next
        Me.buildBounds()
    End Sub

    ''' <summary>
    ''' Places each row lineHeight below the previous one, starting at edgeMargin. With a margin of
    ''' 15 and a height of 20, three rows get Y values of 15, 35 and 55, the running height ends at
    ''' 75, and Max becomes 90. This method only ever enables the scroll bar; disabling it is left
    ''' to Paint.
    ''' </summary>
    Private Sub buildBounds()
        Dim height As Integer = edgeMargin
        If Not IsNothing(stepList) Then
            For i = 0 To stepList.Count - 1
                Dim item As stepContainter = stepList.Item(i)
                ' The width comes from the current control width, which is why Resize calls this
                ' method again.
                item.bounds = New Rectangle(edgeMargin, height, Me.Width - edgeMargin * 2, lineHeight)
                height += lineHeight
                stepList.Item(i) = item
            Next
            If height > Me.Height Then
                vScrollBar.enabled = True
            End If
            vScrollBar.Max = height + edgeMargin
            Invalidate()
        End If
    End Sub

    Private Sub showList_Click(sender As Object, e As EventArgs) Handles Me.Click
    End Sub

    Private Sub stepList_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        Dim i As Integer = 0
        ' Adds the scroll offset so the point can be compared with the unscrolled row bounds.
        Dim pt As Point = New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)
        For i = 0 To stepList.Count - 1
            Dim step_ As stepContainter = stepList.Item(i)
            If step_.bounds.Contains(pt) Then
                RaiseEvent doubleClickStep(i)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' A right press chooses the context menu before it opens: the Edit Step menu when over a row,
    ''' otherwise the empty newContext. Any other button records which row was grabbed.
    ''' </summary>
    Private Sub showList_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        hitPos = e.Location
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            If hitButton(e.Location) Then
                Me.ContextMenu = context
            Else
                Me.ContextMenu = newContext
            End If
        Else
            For i = 0 To stepList.Count - 1
                Dim pt As Point = New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)
                If stepList.Item(i).bounds.Contains(pt) Then
                    ' For example, a press at content point (40, 42) on a row at (15, 35) gives an
                    ' offset of (25, 7).
                    dragOffset = New Point(pt.X - stepList.Item(i).bounds.X, pt.Y - stepList.Item(i).bounds.Y)
                    dragIndex = i
                    Exit For
                Else
                    ' Resetting on every miss means a press below all rows leaves dragIndex at -1.
                    dragIndex = -1
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Only the grabbed row's Y follows the pointer. Once its top passes a neighbour's top, the
    ''' list is sorted by Y, dragIndex and selectedIndex are moved to follow the same rows, and
    ''' buildBounds snaps every row back into its slot.
    ''' </summary>
    Private Sub showList_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If dragIndex > -1 Then
            Dim pt As Point = New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)
            Dim item As stepContainter = stepList.Item(dragIndex)
            item.bounds.Y = pt.Y - dragOffset.Y
            stepList.Item(dragIndex) = item

            If dragIndex > 0 Then
                ' With rows at 15 and 35, dragging row 1 to Y 14 puts it above row 0, so the two
                ' rows swap.
                If stepList.Item(dragIndex - 1).bounds.Y > stepList.Item(dragIndex).bounds.Y Then
                    'moved up
                    If selectedIndex = dragIndex - 1 Then
                        ' The selection stays on the same step: if the selected row is displaced
                        ' down it moves down one, and if it is the dragged row it moves up one.
                        selectedIndex += 1
                    ElseIf selectedIndex = dragIndex Then
                        selectedIndex -= 1
                    End If
                    dragIndex -= 1
                    sortList(stepList)
                    buildBounds()
                End If
            End If
            If dragIndex < stepList.Count - 1 Then
                If stepList.Item(dragIndex + 1).bounds.Y < stepList.Item(dragIndex).bounds.Y Then
                    'moved down
                    If selectedIndex = dragIndex + 1 Then
                        selectedIndex -= 1
                    ElseIf selectedIndex = dragIndex Then
                        selectedIndex += 1
                    End If
                    dragIndex += 1
                    sortList(stepList)
                    buildBounds()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' A release within 3 pixels vertically of the press counts as a click and may select a row.
    ''' After that the drag ends and the rows snap back into their slots.
    ''' </summary>
    Private Sub showList_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If Math.Abs(e.Location.Y - hitPos.Y) < 3 Then
            hitTest(e.Location, e.Button)
        End If
        dragIndex = -1
        buildBounds()
    End Sub

    ''' <summary>
    ''' Sorts the rows by Y, then brings steps.masterSteps into the same id order. When the master
    ''' entry at position i does not match row i, it is moved to the end of the list. hasMoved then
    ''' undoes the loop's increment so that position i is checked again.
    ''' </summary>
    Private Sub sortList(ByVal sortList As List(Of stepContainter))
        sortList.Sort(Function(elementA, elementB) elementA.bounds.Y.CompareTo(elementB.bounds.Y))
        Dim hasMoved As Boolean = False
        For i = 0 To steps.masterSteps.Count - 1
            If hasMoved Then
                i -= 1
            End If
            If steps.masterSteps.Item(i).id <> sortList.Item(i).id Then
                steps.masterSteps.Add(steps.masterSteps(i))
                steps.masterSteps.RemoveAt(i)
                hasMoved = True
            Else
                hasMoved = False
            End If
            steps.steps.Clear()
            steps.setInputValues(0, 1, False)
        Next
    End Sub

    ''' <summary>
    ''' The scroll bar is enabled only when the last row's bottom goes past the control's height.
    ''' Non-dragged rows are drawn first, and the grabbed row is drawn last in light grey so it sits
    ''' on top. Any exception is logged rather than thrown out of the paint.
    ''' </summary>
    Private Sub container_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            Dim t As Integer = refreshCount
            If stepList.Count = 0 Then
                Exit Sub
            End If

            Dim lastElement = stepList.Item(stepList.Count - 1)
            If lastElement.bounds.Bottom > Me.Height Then
                vScrollBar.enabled = True
            Else
                vScrollBar.enabled = False
            End If
            refreshCount += 1
            If refreshCount >= 90 Then
                refreshCount = 0
            End If
            Dim drawFont As New Font("Arial", 10)
            Dim drawFormat As New StringFormat()
            drawFormat.LineAlignment = StringAlignment.Center
            For j = 0 To stepList.Count - 1
                If j <> dragIndex Then
                    Dim fill As SolidBrush
                    If selectedIndex = j Then
                        fill = ControlSelect
                    Else
                        ' Unselected rows alternate between two fills by index.
                        If j Mod 2 = 0 Then
                            fill = ContentLight
                        Else
                            fill = ContentMid
                        End If
                    End If
                    Dim b = stepList.Item(j).bounds
                    ' The scroll offset is applied only while scrolling is enabled, so a short
                    ' list draws at its laid-out position.
                    If vScrollBar.enabled Then
                        b.Y -= vScrollBar.scrollPos
                    End If
                    If selectedIndex = j Then
                        uiElements.addRoundedRectangle(b, e.Graphics, fill, Pens.Black, stepList.Item(j).name, DarkText)
                    Else
                        uiElements.addRoundedRectangle(b, e.Graphics, fill, Pens.Black, stepList.Item(j).name)
                    End If
                End If
            Next

            If dragIndex > -1 Then
                Dim b = stepList.Item(dragIndex).bounds
                If vScrollBar.enabled Then
                    b.Y -= vScrollBar.scrollPos
                End If
                Using dragFill As New SolidBrush(Color.FromArgb(200, 200, 200))
                    uiElements.addRoundedRectangle(b, e.Graphics, dragFill, Pens.Black, stepList.Item(dragIndex).name, DarkText)
                End Using
            End If
            drawFormat.Dispose()
            drawFont.Dispose()
        Catch Ex As Exception
            Log.logError(Ex.Message, Ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Only left and right buttons select. There is no Exit For, so every row containing the point
    ''' sets the selection and raises changeSelection. With laid-out rows that do not overlap, this
    ''' happens at most once.
    ''' </summary>
    Private Sub hitTest(ByVal pt As Point, ByVal btn As System.Windows.Forms.MouseButtons)
        Dim i As Integer = -1
        If Not IsNothing(stepList) Then
            For Each item In stepList
                i += 1
                Dim b = item.bounds
                b.Y -= vScrollBar.scrollPos
                If b.Contains(pt) AndAlso (btn = MouseButtons.Left Or btn = MouseButtons.Right) Then
                    selectedIndex = i
                    RaiseEvent changeSelection(i)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the point, in control coordinates, lies on any row. MouseDown uses the
    ''' result to pick a context menu.
    ''' </summary>
    Private Function hitButton(ByVal pt As Point) As Boolean
        For Each f In stepList
            Dim b = f.bounds
            b.Y -= vScrollBar.scrollPos
            If b.Contains(pt) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The Edit Step menu item reuses the double-click event with the current selection.
    ''' </summary>
    Private Sub editStep(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent doubleClickStep(selectedIndex)
    End Sub

    ''' <summary>
    ''' Finds the row under hitPos and asks for confirmation. Only Yes deletes the file named after
    ''' the row's label plus .xml, removes the row and rebuilds the list. No or Cancel ends the
    ''' search.
    ''' </summary>
    Private Sub deleteCuelist(ByVal sender As Object, ByVal e As EventArgs)
        For i = 0 To stepList.Count - 1
            Dim x = stepList.Item(i).bounds
            x.Y -= vScrollBar.scrollPos
            If x.Contains(hitPos) Then
                If MsgBox("Are you sure you want to delete " + stepList.Item(i).name + "?", vbYesNoCancel) = MsgBoxResult.Yes Then
                    files.DeleteCuelist(stepList.Item(i).name + ".xml")
                    If selectedIndex = i Then
                        If i > 0 Then
                            selectedIndex -= 1
                        End If
                    ElseIf i > selectedIndex Then
                        selectedIndex -= 1
                    End If
                    stepList.RemoveAt(i)
                    RefreshList()
                    Exit For
                Else
                    Exit For
                End If
            End If
        Next
    End Sub

    Private Sub clearCuelists(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub newCuelist(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Row widths depend on the control width, so the rows are laid out again on every resize.
    ''' </summary>
    Private Sub showList_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        buildBounds()
    End Sub

End Class
