' Shows the cuelists of the current show as a vertical list of rows, one per XML file in the
' show's cues folder, and lets the user select, reorder by dragging, rename, duplicate and delete
' them. Each row keeps its name and a layout rectangle, and that rectangle's Y doubles as the sort
' key: buildBounds stacks the rows, mouse handlers move the dragged row's Y, and sortList reorders
' the list by Y and passes the resulting name order to ShowData. Selecting a row sets the
' SelectedShow bindable, whose change handler asks ShowData to load that cuelist. Reorders and
' selection changes are flagged during mouse handling and saved through FileIO on mouse-up.
Imports System.Security
Imports System.IO

Public Class ShowListPanel
    Inherits Container

    Private refreshCount As Integer
    ''' <summary>
    ''' One row of the list: the cuelist file name without ".xml" and its rectangle in unscrolled
    ''' panel coordinates.
    ''' </summary>
    Private Structure cueList
        Dim name As String
        Dim bounds As Rectangle
    End Structure

    Private listItems As New List(Of cueList)
    ''' <summary>
    ''' Height of each row and of the toolbar buttons, in pixels.
    ''' </summary>
    Private lineHeight As Integer = 20
    ''' <summary>
    ''' Left and right inset of rows; twice this value is also the Y where the first row starts,
    ''' leaving room for the buttons.
    ''' </summary>
    Private edgeMargin As Integer = 20

    Private files As FileIO

    ''' <summary>
    ''' Index of the row being dragged, or -1 when no drag is in progress.
    ''' </summary>
    Private dragIndex As Integer = -1
    ''' <summary>
    ''' Distance from the dragged row's top-left corner to the point where it was grabbed, so the
    ''' row does not jump to the cursor.
    ''' </summary>
    Private dragOffset As Point

    Public Event changeCueList(ByVal cuelist As String)
    Public Event importCuelist(ByVal path As String)

    Private context As New ContextMenu
    Private newContext As New ContextMenu

    Dim isDrag As Boolean
    ''' <summary>
    ''' Location of the last mouse-down, used to tell clicks from drags and to find the row a
    ''' context menu was opened on.
    ''' </summary>
    Dim hitPos As Point

    Private showManager As ShowData
    Private bindingPath As New BindingPath("Show List Panel")

    Public Sub New(ByVal fileManager As FileIO, ByVal sm As ShowData)

        ' This call is required by the designer.
        InitializeComponent()
        showManager = sm
        files = fileManager

        ' Add any initialization after the InitializeComponent() call.
        Me.ContainerType = PanelTypes.ShowList

        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        ' The handlers are attached by index, so each AddHandler must directly follow the Add it
        ' refers to.
        context.MenuItems.Add("Rename")
        AddHandler context.MenuItems.Item(0).Click, AddressOf renameCuelist
        context.MenuItems.Add("Duplicate")
        AddHandler context.MenuItems.Item(1).Click, AddressOf duplicateCuelist
        context.MenuItems.Add("Delete")
        AddHandler context.MenuItems.Item(2).Click, AddressOf deleteCuelist
        context.MenuItems.Add("Clear All")
        AddHandler context.MenuItems.Item(3).Click, AddressOf clearCuelists

        newContext.MenuItems.Add("New")
        AddHandler newContext.MenuItems.Item(0).Click, AddressOf newList
        newContext.MenuItems.Add("Clear All")
        AddHandler newContext.MenuItems.Item(1).Click, AddressOf clearCuelists

        ' The buttons sit in a row at Y 6, 64 wide with 6 pixel gaps: Add spans X 20 to 84,
        ' Duplicate 90 to 154, Delete 160 to 224.
        btnAddCuelist.Bounds = New Rectangle(edgeMargin, 6, 64, lineHeight)
        btnAddCuelist.Name = "Add"
        btnAddCuelist.tooltip = "Add a new cuelist to this show."
        Me.uiControls.Add(btnAddCuelist)

        btnDuplicateCuelist.Bounds = New Rectangle(btnAddCuelist.Bounds.Right + 6, 6, 64, lineHeight)
        btnDuplicateCuelist.Name = "Duplicate"
        btnDuplicateCuelist.tooltip = "Duplicate the selected cuelist."
        Me.uiControls.Add(btnDuplicateCuelist)

        btnDeleteCuelist.Bounds = New Rectangle(btnDuplicateCuelist.Bounds.Right + 6, 6, 64, lineHeight)
        btnDeleteCuelist.Name = "Delete"
        btnDeleteCuelist.tooltip = "Delete the selected cuelist."
        Me.uiControls.Add(btnDeleteCuelist)

        ignoreAutoRedraw = True

        RefreshList()
    End Sub

    ''' <summary>
    ''' Writes one "cuelist" pair per row in current display order, with names XML-escaped.
    ''' </summary>
    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        Dim save As New List(Of nameValuePair)
        For Each cl As cueList In listItems
            Dim state As New nameValuePair
            state.name = "cuelist"
            state.value = SecurityElement.Escape(cl.name)
            save.Add(state)
        Next
        Return save
    End Function

    ''' <summary>
    ''' An empty state falls back to scanning the folder; otherwise the saved order is restored,
    ''' keeping only names whose file still exists and skipping repeated names.
    ''' </summary>
    Public Overrides Sub setState(ByVal state As System.Collections.Generic.List(Of Container.nameValuePair))
        If state.Count = 0 Then
            'The show panel is being initialized.
            RefreshList()
            Return
        End If

        listItems.Clear()
        For Each s As nameValuePair In state
            If s.name = "cuelist" Then
                Dim cl As New cueList
                cl.name = s.value
                If My.Computer.FileSystem.FileExists(Common.App_Data & "show\cues\" & cl.name & ".xml") Then
                    Dim r As Boolean = False
                    For i As Integer = 0 To listItems.Count - 1
                        If listItems(i).name = cl.name Then
                            r = True
                            Exit For
                        End If
                    Next
                    If Not r Then listItems.Add(cl)
                End If
            End If
        Next
        ' Rows are stacked in state order, so the sort by Y keeps that order and pushes it to
        ' ShowData; the selection then resets to the first cuelist.
        buildBounds()
        sortList(listItems)
        showManager.index = 0
    End Sub

    ''' <summary>
    ''' Syncs the list with the cues folder: existing rows keep their order, rows whose file is gone
    ''' are dropped, and new files are appended at the end.
    ''' </summary>
    Public Sub RefreshList()
        Dim file As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Common.App_Data & "show\cues\")

        Dim sort As Boolean = False

        'Remove any entries in the list not in the folder
        For i As Integer = listItems.Count - 1 To 0 Step -1
            If Not My.Computer.FileSystem.FileExists(Common.App_Data & "show\cues\" & listItems(i).name & ".xml") Then
                listItems.RemoveAt(i)
            End If
        Next i

        'Add any entries not in the list.
        For i As Integer = 0 To file.Count - 1
            Dim s As String = Path.GetFileNameWithoutExtension(file.Item(i))

            Dim exists As Boolean = False
            For j As Integer = 0 To listItems.Count - 1
                If listItems.Item(j).name = s Then
                    exists = True
                    Exit For
                End If
            Next
            If exists = False Then
                Dim c As New cueList
                c.name = s
                listItems.Add(c)
                sort = True
            End If
        Next

        buildBounds()
        sortList(listItems) 'Sort by order in which it's shown in the list.
    End Sub 'reload cuelists from the harddrive.

    ''' <summary>
    ''' Assigns every row its slot; for 3 rows with margin 20 and height 20, tops are 40, 60 and 80,
    ''' y ends at 100 and the scroll maximum becomes 120. This also snaps a dragged row back into
    ''' its slot.
    ''' </summary>
    Private Sub buildBounds()
        'Create an element for each cue in the list.
        Dim y As Integer = edgeMargin * 2 'Add space for the buttons.
        For i As Integer = 0 To listItems.Count - 1
            Dim c As cueList = listItems.Item(i)
            c.bounds = New Rectangle(edgeMargin, y, Me.Width - (edgeMargin * 2), lineHeight)
            y += lineHeight
            ' cueList is a structure, so the changed copy must be written back into the list.
            listItems.Item(i) = c
        Next
        vScrollBar.Max = y + edgeMargin
        Invalidate()
    End Sub

    ''' <summary>
    ''' Selects the row with the given name by setting ShowData's index directly; an unknown name
    ''' changes nothing.
    ''' </summary>
    Public Sub setSelection(ByVal name As String)
        For i As Integer = 0 To listItems.Count - 1
            If listItems.Item(i).name = name Then
                showManager.index = i
                Invalidate()
                Exit For
            End If
        Next
    End Sub 'another thing for fixing the "Show Details" needing to be displayed.

    ''' <summary>
    ''' A right-click picks the row menu when over a row and the "New / Clear All" menu otherwise; a
    ''' left press starts a drag if it lands on a row.
    ''' </summary>
    Private Sub showList_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        hitPos = e.Location

        'handle right-click context menu.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            'is the mouse hitting a button?
            If hitButton(e.Location) = True Then
                ContextMenu = context
            Else
                ContextMenu = newContext
            End If
        Else
            ' Row bounds are unscrolled, so the mouse point is shifted by the scroll position
            ' before testing.
            Dim EndPt As New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)

            For i As Integer = 0 To listItems.Count - 1
                If listItems.Item(i).bounds.Contains(EndPt) Then
                    dragOffset = New Point(EndPt.X - listItems.Item(i).bounds.X, EndPt.Y - listItems.Item(i).bounds.Y)
                    dragIndex = i
                    Exit For
                Else
                    ' Leaves dragIndex at -1 when the press misses every row.
                    dragIndex = -1
                End If
            Next
        End If
        Invalidate()
    End Sub

    Private Sub showList_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Shows the load tooltip for the row under the cursor, whether or not a drag is in
        ' progress.
        For Each li As cueList In listItems
            If li.bounds.Contains(New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)) Then
                setToolTip("Load cuelist """ & li.name & """.", e.Location, False)
            End If
        Next

        If dragIndex > -1 Then
            Dim ds As cueList = listItems.Item(dragIndex)
            Dim EndPt As New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)
            ' Only the dragged row moves; its top follows the cursor minus the grab offset.
            ds.bounds.Y = EndPt.Y - dragOffset.Y
            ' Written back because ds is a copy of the structure.
            listItems.Item(dragIndex) = ds
            'Check if we need to rearrange the list
            'Moving up the list...
            If dragIndex > 0 Then
                ' Example: rows at 40, 60, 80 and row 2 grabbed 5 pixels below its top; moving the
                ' cursor to Y 63 puts its top at 58, above row 1, so the sort swaps them and the
                ' dragged row becomes index 1.
                If listItems.Item((dragIndex - 1)).bounds.Y > listItems.Item(dragIndex).bounds.Y Then
                    'Switch the adjacent items
                    bSaveRequired = True
                    sortList(listItems)
                    'Find the new index
                    For i As Integer = 0 To listItems.Count - 1
                        If listItems.Item(i).name = ds.name Then
                            dragIndex = i
                        End If
                    Next
                    buildBounds()
                End If
            End If
            'Moving down the list...
            If dragIndex < listItems.Count - 1 Then
                ' Mirror of the upward check: the row passed the one below it, so the list is
                ' re-sorted and the index re-found.
                If listItems.Item((dragIndex + 1)).bounds.Y < listItems.Item(dragIndex).bounds.Y Then
                    bSaveRequired = True
                    sortList(listItems)
                    For i As Integer = 0 To listItems.Count - 1
                        If listItems.Item(i).name Is ds.name Then
                            dragIndex = i
                        End If
                    Next
                    buildBounds()
                End If
            End If
        End If
    End Sub

    Private Sub showList_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' Counts as a click only if the pointer moved less than 3 pixels vertically; horizontal
        ' movement is ignored.
        If (Math.Abs(e.Location.Y - hitPos.Y) < 3) Then
            hitTest(e.Location, e.Button)
        End If

        ' Ends any drag by re-sorting, then buildBounds snaps all rows to their slots.
        If dragIndex > -1 Then
            sortList(listItems)
        End If
        dragIndex = -1

        buildBounds()

        ' Reorders and selection changes made since mouse-down are each saved once here and their
        ' flags cleared.
        If bSaveRequired Then
            files.save(True, False, False, False, True, "Cuelist Order Changed")
            bSaveRequired = False
        End If

        If bCuelistChanged Then
            files.save(True, False, False, False, True, "Cuelist Changed")
            bCuelistChanged = False
        End If

        Invalidate()
    End Sub

    ''' <summary>
    ''' Orders rows by their top edge and sends the resulting name order to ShowData, so the display
    ''' order and the show's order stay in step.
    ''' </summary>
    Private Sub sortList(ByVal sortList As List(Of cueList))
        sortList.Sort(Function(ByVal elementA As cueList, ByVal elementB As cueList) elementA.bounds.Y.CompareTo(elementB.bounds.Y))
        Dim nameList As New List(Of String)
        For i As Integer = 0 To sortList.Count - 1
            nameList.Add(sortList.Item(i).name)
        Next
        showManager.sortCuelists(nameList)
    End Sub

    Private Sub showList_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            ' With no rows only the background is cleared; the base paint still runs after the
            ' Try.
            If listItems.Count = 0 Then
                e.Graphics.Clear(uiElements.PanelLight.Color())
                Exit Try
            End If

            ' The scrollbar is only enabled when the last row's bottom lies below the panel.
            Dim temp As cueList = listItems.Item((listItems.Count - 1))
            If temp.bounds.Bottom > Me.Height Then
                vScrollBar.enabled = True
            Else
                vScrollBar.enabled = False
            End If

            refreshCount += 1

            'Draw the background and border.
            e.Graphics.Clear(uiElements.PanelLight.Color())

            uiElements.addRoundedRectangle(New Rectangle(14, 34, Bounds.Width - 28, Bounds.Height + 10), e.Graphics, uiElements.PanelDim, Pens.Transparent, "", Nothing, Nothing)
            If refreshCount >= 90 Then refreshCount = 0

            'Apply the font to the text.
            Dim f As New Font("Arial", 10)
            Dim txtColor As SolidBrush = Nothing
            Dim sf As New StringFormat
            sf.LineAlignment = StringAlignment.Center
            sf.Alignment = StringAlignment.Near

            ' The dragged row is skipped here and drawn last so it appears on top of the others.
            For i As Integer = 0 To listItems.Count - 1
                If i <> dragIndex Then
                    Dim c As SolidBrush
                    ' The selected row uses the select colour with dark text; the rest alternate
                    ' light and mid colours with light text.
                    If showManager.index = i Then
                        c = uiElements.ControlSelect
                        txtColor = uiElements.DarkText
                    Else
                        txtColor = uiElements.LightText
                        If i Mod 2 = 0 Then
                            c = uiElements.ContentLight
                        Else
                            c = uiElements.ContentMid
                        End If
                    End If
                    Dim r As Rectangle = listItems.Item(i).bounds
                    If vScrollBar.enabled Then r.Y = r.Y - vScrollBar.scrollPos

                    ' Rows are labelled with their one-based position, such as "1. " followed by
                    ' the name.
                    uiElements.addRoundedRectangle(r, e.Graphics, c, Pens.Black, (i + 1) & ". " & listItems(i).name, txtColor, sf)
                End If
            Next

            If dragIndex > -1 Then
                Dim r As Rectangle = listItems.Item(dragIndex).bounds
                If vScrollBar.enabled Then r.Y = r.Y - vScrollBar.scrollPos
                uiElements.addRoundedRectangle(r, e.Graphics, uiElements.ContentLight, Pens.Black, listItems(dragIndex).name, Nothing, sf)
            End If
            ' Repaints the top 34 pixels so rows scrolled upward are hidden behind the button
            ' area.
            e.Graphics.FillRectangle(uiElements.PanelLight, New Rectangle(0, 0, Width, 34))
            f.Dispose()
            sf.Dispose()
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
        MyBase.container_Paint(sender, e)
    End Sub

    ''' <summary>
    ''' Finds the row under a click; only a left click selects it, and picking a different row than
    ''' the current one marks the selection for saving on mouse-up.
    ''' </summary>
    Private Sub hitTest(ByVal pt As Point, ByVal btn As System.Windows.Forms.MouseButtons)
        Dim i As Integer = -1
        For Each cue As cueList In listItems
            i += 1
            Dim b As Rectangle = cue.bounds
            b.Y = b.Y - vScrollBar.scrollPos
            If b.Contains(pt) Then
                'Ignore this button if it's a right-click.
                If btn = Windows.Forms.MouseButtons.Left Then
                    If i <> showManager.index Then
                        bCuelistChanged = True
                    End If
                    ' Setting the bindable leads to SelectedShow_ValueChanged, which loads the
                    ' cuelist.
                    SelectedShow.Value = i
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tells whether a point is over any row, used to choose the right-click menu.
    ''' </summary>
    Private Function hitButton(ByVal pt As Point) As Boolean
        For Each cue As cueList In listItems
            Dim b As Rectangle = cue.bounds
            b.Y = b.Y - vScrollBar.scrollPos
            If b.Contains(pt) Then Return True
        Next
        Return False
    End Function 'Check the location of the mouse and return true if over a button.



    ''' <summary>
    ''' Acts on the row under hitPos, the point where the context menu was opened.
    ''' </summary>
    Private Sub renameCuelist(ByVal sender As Object, ByVal e As System.EventArgs)
        For i As Integer = 0 To listItems.Count - 1
            Dim b As Rectangle = listItems.Item(i).bounds
            b.Y = b.Y - vScrollBar.scrollPos
            If b.Contains(hitPos) Then
                Dim inp As New TextDialog(listItems.Item(i).name, "Enter Cuelist Name")
                If inp.ShowDialog = Windows.Forms.DialogResult.OK Then
                    'Need to confirm the name is ok before saving.
                    Dim file As String = showManager.renameCuelist(listItems.Item(i).name, inp.Value)
                    If file = "" Then 'The save succeeded.
                        Dim cue As cueList = listItems.Item(i)
                        cue.name = inp.Value
                        listItems.Item(i) = cue
                        Invalidate()
                    Else
                        MsgBox(file, MsgBoxStyle.Exclamation)
                        ' On a rejected name the message is shown and the dialog opens again,
                        ' pre-filled with the old name, until the user succeeds or cancels.
                        renameCuelist(sender, e)
                    End If
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Imports a copy of the right-clicked cuelist's file through ShowData; the new entry is not
    ''' added to this list here.
    ''' </summary>
    Private Sub duplicateCuelist(ByVal sender As Object, ByVal e As System.EventArgs)
        For Each cue As cueList In listItems
            Dim b As Rectangle = cue.bounds
            b.Y = b.Y - vScrollBar.scrollPos
            If b.Contains(hitPos) Then
                showManager.importCuelist(Common.App_Data & "show\cues\" & cue.name & ".xml")
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only an explicit Yes deletes; No and Cancel leave the list as it is.
    ''' </summary>
    Private Sub deleteCuelist(ByVal sender As Object, ByVal e As System.EventArgs)
        For i As Integer = 0 To listItems.Count - 1
            Dim b As Rectangle = listItems.Item(i).bounds
            b.Y = b.Y - vScrollBar.scrollPos
            If b.Contains(hitPos) Then
                If MsgBox("Are you sure you want to delete " & listItems.Item(i).name & "?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                    showManager.deleteCuelist(listItems.Item(i).name)
                    listItems.RemoveAt(i)
                    ' Rescans the folder after the removal; the loop must stop here because the
                    ' list has changed.
                    RefreshList()
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every cuelist through ShowData after a Yes, then rescans the folder to rebuild the
    ''' rows.
    ''' </summary>
    Private Sub clearCuelists(ByVal sender As Object, ByVal e As System.EventArgs)
        If MsgBox("Are you sure you want to delete all cuelists in this show?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            showManager.clearCuelists()
            RefreshList()
        End If
    End Sub

    Private Sub newList(ByVal sender As Object, ByVal e As System.EventArgs)
        createCuelist("")
    End Sub

    ''' <summary>
    ''' On a rejected name the message is shown and the dialog reopens with the name the user typed.
    ''' </summary>
    Private Sub createCuelist(ByVal name As String)
        Dim inp As New TextDialog(name, "Enter Cuelist Name")
        If inp.ShowDialog = Windows.Forms.DialogResult.OK Then
            'Need to confirm the name is ok before saving.
            Dim file As String = showManager.addCuelist(inp.Value)
            If file <> "" Then
                MsgBox(file, MsgBoxStyle.Exclamation)
                'Need to let the user try again.
                createCuelist(inp.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Row widths depend on the panel width, so the layout is rebuilt on each resize.
    ''' </summary>
    Private Sub showList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        'rebuild bounds.
        buildBounds()
    End Sub 'Rebuild the boundaries of elements.

    Private WithEvents btnAddCuelist As New ButtonControl(Me, bindingPath.Append("Add Cuelist"))
    Private WithEvents btnDeleteCuelist As New ButtonControl(Me, bindingPath.Append("Delete Cuelist"))
    Private WithEvents btnDuplicateCuelist As New ButtonControl(Me, bindingPath.Append("Duplicate Cuelist"))

    Private WithEvents SelectedShow As New IndexBindable(bindingPath.Append("Select Show"))

    Private lastIndex As Integer = 0

    Private Sub btnAddCuelist_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnAddCuelist.MouseClick
        newList(sender, e)
    End Sub
    ''' <summary>
    ''' Deletes the active cuelist, the row whose file name matches ShowData's current path; AndAlso
    ''' asks for confirmation only on that row.
    ''' </summary>
    Private Sub btnDeleteCuelist_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDeleteCuelist.MouseClick
        For i As Integer = 0 To listItems.Count - 1
            If listItems.Item(i).name & ".xml" = showManager.cues.path AndAlso MsgBox("Are you sure you want to delete " & listItems.Item(i).name & "?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                showManager.deleteCuelist(listItems.Item(i).name)
                listItems.RemoveAt(i)
                RefreshList()
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Duplicates the active cuelist, matched by its file name against ShowData's current path.
    ''' </summary>
    Private Sub btnDuplicateCuelist_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDuplicateCuelist.MouseClick
        For Each cue As cueList In listItems
            If cue.name & ".xml" = showManager.cues.path Then
                showManager.importCuelist(Common.App_Data & "show\cues\" & cue.name & ".xml")
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Set during drag or click handling and cleared by the save in the mouse-up handler.
    ''' </summary>
    Private bSaveRequired As Boolean = False
    Private bCuelistChanged As Boolean = False
    ''' <summary>
    ''' The bindable's value is converted to a row index and checked against the list size before
    ''' the matching ".xml" file is selected.
    ''' </summary>
    Private Sub SelectedShow_ValueChanged(ByVal sender As Object, ByVal value As Double) Handles SelectedShow.ValueChanged
        Dim v As Integer = CInt(value)
        If v > -1 And v < listItems.Count Then
            showManager.selectCuelist(listItems.Item(v).name & ".xml")
        End If
    End Sub
End Class
