''' <summary>
''' Shows the steps of a stepEffectCore as a vertical list of rounded boxes that can be selected,
''' reordered by dragging, and opened for editing. RefreshList copies each step's id and a label
''' into the au list, and buildBounds is called to place the boxes. Mouse handlers convert screen
''' points to list coordinates by adding or subtracting vScrollBar.scrollPos, and report choices
''' through changeSelection and doubleClickStep. Dragging moves one entry's Y; when it passes a
''' neighbour, sortList re-sorts au by Y and reorders steps.masterSteps to match, so selectedIndex
''' and dragIndex must be adjusted before each sort.
''' </summary>
Public Class stepList
    Inherits container
    Private refreshCount As Integer

    ''' <summary>
    ''' One row of the list: the label drawn in the box, its rectangle in list coordinates without
    ''' scrolling, and the step id used to match it against the step data.
    ''' </summary>
    Private Structure stepContainter
        Dim name As String
        Dim bounds As Rectangle
        Dim id As Guid
    End Structure
    ''' <summary>
    ''' Display entries in screen order; index i here is the index raised in changeSelection and
    ''' doubleClickStep events.
    ''' </summary>
    Private au As New List(Of stepContainter)
    Private steps As stepEffectCore
    Private lineHeight As Integer = 20
    Private edgeMargin As Integer = 15
    Private files As fileIO
    ''' <summary>
    ''' Index in au of the entry being dragged, or -1 when no drag is in progress; Paint draws this
    ''' entry last so it stays on top.
    ''' </summary>
    Private dragIndex As Integer = -1
    ''' <summary>
    ''' Vertical distance from the cursor to the top of the dragged entry, kept so the box does not
    ''' jump to the cursor when the drag starts.
    ''' </summary>
    Private dragOffset As Point
    Public selectedIndex As Integer = 0
    Event changeSelection(ByVal index As Integer)
    Event doubleClickStep(ByVal index As Integer)
    Dim context As New ContextMenu
    Dim newContext As New ContextMenu
    Private isDrag As Boolean
    ''' <summary>
    ''' Point compared against the release point in MouseUp to tell a click from a drag, and used by
    ''' deleteCuelist to find the entry under the cursor.
    ''' </summary>
    Private hitPos As Point
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.ContainerType = PanelTypes.ShowList
        ' Add any initialization after the InitializeComponent() call.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        ' The menu has a single item, so MenuItems(0) is the "Edit Step" entry just added.
        context.MenuItems.Add("Edit Step")
        AddHandler context.MenuItems(0).Click, AddressOf editStep
        Me.ignoreAutoRedraw = True
        AddHandler Me.MouseDown, AddressOf showList_MouseDown
    End Sub

    Public Sub setStepEffect(ByVal steps As stepEffectCore)
        Me.steps = steps
        RefreshList()
    End Sub
    Public Sub RefreshList()
        ' The list is rebuilt from scratch, so any drag positions stored in au are discarded.
        au.Clear()

        Dim top As Integer = edgeMargin
        ' Called before reading steps.steps, which sortList also clears and refills through the
        ' same call.
        steps.setInputValues(0, 1, False)
        For i = 0 To steps.steps.Count - 1
            Dim id = steps.steps(i).id
            Dim found As Boolean = False
            ' Skips a step whose id is already listed, so a step that appears twice in steps.steps
            ' produces only one row.
            For x = 0 To au.Count - 1
                If au(x).id = id Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                Dim n As New stepContainter
                ' For example, a step named Intro with length 5 and fadeOut 2 is shown as "Intro -
                ' Length: 5  Fade: 2".
                n.name = steps.steps(i).name & " - Length: " & steps.steps(i).length & "  Fade: " & steps.steps(i).fadeOut
                n.id = steps.steps(i).id
                au.Add(n)
            End If
        Next
        buildBounds()
    End Sub

    Private Sub showList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
    End Sub

    Private Sub stepList_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        For i = 0 To au.Count - 1
            Dim box = au(i)
            Dim pos As Rectangle = box.bounds
            ' Bounds are stored in list coordinates, so the scroll position is subtracted to
            ' compare them with the client-area mouse point.
            pos.Y -= vScrollBar.scrollPos
            If pos.Contains(e.Location) Then
                RaiseEvent doubleClickStep(i)
                Exit Sub
            End If
        Next

    End Sub

    Private Sub showList_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If dragIndex > -1 Then
            ' Converts the cursor to list coordinates, the inverse of the subtraction used in hit
            ' tests.
            Dim pt As New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)
            Dim b = au(dragIndex)
            b.bounds.Y = pt.Y - dragOffset.Y
            au(dragIndex) = b

            ' The dragged entry has moved above the one before it, so the two trade places.
            ' Example: dragging entry 3 while entry 2 is selected; once it passes entry 2,
            ' selectedIndex becomes 3 so the same step stays selected, and dragIndex becomes 2.
            If dragIndex > 0 AndAlso au(dragIndex - 1).bounds.Y > au(dragIndex).bounds.Y Then
                If selectedIndex = dragIndex - 1 Then
                    selectedIndex += 1
                ElseIf selectedIndex = dragIndex Then
                    selectedIndex -= 1
                End If
                dragIndex -= 1
                sortList(au)
                buildBounds()
            End If
            ' Same swap in the downward direction: the following entry moves up one slot and
            ' dragIndex follows the dragged entry down.
            If dragIndex < au.Count - 1 AndAlso au(dragIndex + 1).bounds.Y < au(dragIndex).bounds.Y Then
                If selectedIndex = dragIndex + 1 Then
                    selectedIndex -= 1
                ElseIf selectedIndex = dragIndex Then
                    selectedIndex += 1
                End If
                dragIndex += 1
                sortList(au)
                buildBounds()
            End If
        End If

    End Sub

    Private Sub showList_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' A release within 3 pixels vertically of the press counts as a click and selects the
        ' entry; larger movements count only as a drag.
        If Math.Abs(e.Location.Y - hitPos.Y) < 3 Then
            hitTest(e.Location, e.Button)
        End If
        ' Ends any drag, and buildBounds is called again so the released entry is drawn in place.
        dragIndex = -1
        buildBounds()

    End Sub


    Private Sub sortList(ByVal sortList As List(Of stepContainter))
        ' Orders the entries by their current Y, which moves the dragged entry into its new slot.
        sortList.Sort(Function(elementA As stepContainter, elementB As stepContainter) elementA.bounds.Y.CompareTo(elementB.bounds.Y))
        Dim shift As Boolean = False
        For i = 0 To steps.masterSteps.Count - 1
            If shift Then i -= 1
            ' Where the master step at position i does not have the id of the sorted entry at i,
            ' that master step is moved to the end of masterSteps, and shift makes the next pass
            ' look at index i again.
            If steps.masterSteps(i).id <> sortList(i).id Then
                steps.masterSteps.Add(steps.masterSteps(i))
                steps.masterSteps.RemoveAt(i)
                shift = True
            Else
                shift = False
            End If
            ' The working step list is cleared and refilled from the master steps after each pass,
            ' so it follows the new order.
            steps.steps.Clear()
            steps.setInputValues(0, 1, False)
        Next
    End Sub
    Private Sub container_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Try
            If au.Count = 0 Then Return
            Dim bot = au(au.Count - 1)
            ' Scrolling is needed only when the last entry extends below the visible height.
            If bot.bounds.Bottom > Me.Height Then
                vScrollBar.enabled = True
            Else
                vScrollBar.enabled = False
            End If
            refreshCount += 1
            If refreshCount >= 90 Then refreshCount = 0
            Dim f As New Font("Arial", 10)
            Dim strFormat As New StringFormat
            strFormat.LineAlignment = StringAlignment.Center
            Dim heightH As Integer = 20

            Dim b As SolidBrush
            For i = 0 To au.Count - 1
                ' The dragged entry is skipped here and drawn after the loop so it appears above
                ' its neighbours.
                If Not i = dragIndex Then
                    If selectedIndex = i Then
                        b = uiElements.ControlSelect
                    ElseIf i Mod 2 = 0 Then
                        b = uiElements.ContentLight
                    Else
                        b = uiElements.ContentMid
                    End If
                    Dim bounds As Rectangle = au(i).bounds
                    ' Scroll offset is applied only when the scroll bar is enabled.
                    If vScrollBar.enabled Then
                        bounds.Y -= vScrollBar.scrollPos
                    End If
                    If selectedIndex = i Then
                        uiElements.addRoundedRectangle(bounds, e.Graphics, b, Pens.Black, au(i).name, uiElements.DarkText)
                    Else
                        uiElements.addRoundedRectangle(bounds, e.Graphics, b, Pens.Black, au(i).name)
                    End If

                End If
            Next
            If dragIndex > -1 Then
                Dim bounds As Rectangle = au(dragIndex).bounds
                If vScrollBar.enabled Then
                    bounds.Y -= vScrollBar.scrollPos
                End If
                ' The brush is created for this paint and disposed here, unlike the shared brushes
                ' from uiElements.
                Using dragBrush As New SolidBrush(Color.FromArgb(200, 200, 200))
                    uiElements.addRoundedRectangle(bounds, e.Graphics, dragBrush, Pens.Black, au(dragIndex).name, uiElements.DarkText)
                End Using
            End If
            strFormat.Dispose()
            f.Dispose()

        Catch ex As Exception
            log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub hitTest(ByVal pt As Point, ByVal btn As MouseButtons)
        Dim selection As Integer = -1
        If Not IsNothing(au) Then
            ' selection counts every entry visited, so it equals the entry's index in au when the
            ' point is inside it.
            For Each rect In au
                selection += 1
                Dim pos As Rectangle = rect.bounds
                pos.Y -= vScrollBar.scrollPos
                If pos.Contains(pt) Then
                    ' Only left and right clicks change the selection, so a right click selects
                    ' the entry before the context menu can act on it.
                    If btn = Windows.Forms.MouseButtons.Left Or btn = Windows.Forms.MouseButtons.Right Then
                        selectedIndex = selection
                        RaiseEvent changeSelection(selection)
                    End If
                End If


            Next
        End If
    End Sub
    Private Function hitButton(ByVal pt As Point) As Boolean
        For Each rect In au
            Dim pos As Rectangle = rect.bounds
            pos.Y -= vScrollBar.scrollPos
            If pos.Contains(pt) Then
                Return True
            End If
        Next
        Return False
    End Function
    Private Sub editStep(ByVal sender As Object, ByVal e As EventArgs)
        ' Menu action reuses doubleClickStep with the current selection, so listeners handle it
        ' like a double click.
        RaiseEvent doubleClickStep(selectedIndex)
    End Sub
    Private Sub deleteCuelist(ByVal sender As Object, ByVal e As EventArgs)
        For i = 0 To au.Count - 1
            Dim pos As Rectangle = au(i).bounds
            pos.Y -= vScrollBar.scrollPos
            ' The entry is located from hitPos, not from the selection.
            If pos.Contains(hitPos) Then
                If MsgBox("Are you sure you want to delete " & au(i).name & "?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                    files.DeleteCuelist(au(i).name & ".xml")
                    ' When the selected entry is deleted, the selection moves to the entry above
                    ' it, or stays at 0 for the first entry.
                    If selectedIndex = i Then
                        If i > 0 Then
                            selectedIndex -= 1
                        End If
                    ElseIf i > selectedIndex Then
                        selectedIndex -= 1
                    End If

                    au.RemoveAt(i)
                    RefreshList()
                End If
                Exit For
            End If
        Next
    End Sub
    Private Sub clearCuelists(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    Private Sub newCuelist(ByVal sender As Object, ByVal e As EventArgs)
    End Sub


    Private Sub showList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The box layout depends on the control size, so it is rebuilt after each resize.
        buildBounds()
    End Sub


End Class
