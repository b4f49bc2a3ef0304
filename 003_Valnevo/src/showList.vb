''' <summary>
''' Shows the show's cue lists as a scrollable, reorderable stack of rounded rows, kept in step with
''' the .xml files in the show's cues folder under App_Data. RefreshList and setState rebuild the
''' in-memory cuelists list, then buildBounds and sortList order it by each row's vertical position
''' and hand that name order to the showData instance, so saved output matches the screen. The mouse
''' handlers select rows, drag them to new positions and show tool tips, converting between screen
''' and scrolled coordinates with vScrollBar.scrollPos. Dragging and selecting set flags that
''' MouseUp turns into saves through fileIO. Context-menu and button actions rename, duplicate,
''' delete, add or clear cue lists, mostly by calling showData and then RefreshList.
''' </summary>
Public Class showList

    ''' <summary>
    ''' One row per cue list: the name is the file name without ".xml", and bounds is the row
    ''' rectangle in unscrolled content coordinates, which is also the sort key.
    ''' </summary>
    Private Structure cueList
        Dim name As String
        Dim bounds As Rectangle
    End Structure

    Private refreshCount As Integer
    Private cuelists As New List(Of cueList)
    Public Event changeCueList(ByVal cuelist As String)
    ''' <summary>
    ''' Row height in pixels, shared by the rows and the three toolbar buttons.
    ''' </summary>
    Private lineHeight As Integer = 20
    Private edgeMargin As Integer = 20
    Private files As fileIO
    ''' <summary>
    ''' Index into cuelists of the row being dragged; -1 means no drag is in progress, and both
    ''' MouseMove and Paint test for that.
    ''' </summary>
    Private dragIndex As Integer = -1
    Private dragOffset As Point
    Public Event importCuelist(ByVal path As String)
    ''' <summary>
    ''' context holds the per-row actions and newContext holds the list-wide ones; handlers are
    ''' attached by item index, so the order of the Add calls must match the AddHandler indexes.
    ''' </summary>
    Private context As New ContextMenu
    Private newContext As New ContextMenu
    Private isDrag As Boolean
    ''' <summary>
    ''' Client-space point of the last press; MouseUp measures click-versus-drag from it, and the
    ''' context-menu actions find their target row with it.
    ''' </summary>
    Private hitPos As Point
    Private showManager As showData
    Private WithEvents btnAddCuelist As New uiButton(Me)
    Private WithEvents btnDeleteCuelist As New uiButton(Me)
    Private WithEvents btnDuplicateCuelist As New uiButton(Me)
    ''' <summary>
    ''' Set while rows are reordered and cleared by MouseUp once the new order is saved.
    ''' </summary>
    Private bSaveRequired As Boolean = False
    ''' <summary>
    ''' Set by hitTest when a left click picks a different row; MouseUp saves and clears it.
    ''' </summary>
    Private bCuelistChanged As Boolean = False

    Sub New(ByVal fileManager As fileIO, ByVal sm As showData)

        InitializeComponent()
        showManager = sm

        files = fileManager
        ContainerType = PanelTypes.ShowList

        ' Double buffering plus all painting in WM_PAINT keeps the rows from flickering while they
        ' are dragged or scrolled.
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        context.MenuItems.Add("Rename")
        AddHandler context.MenuItems(0).Click, AddressOf renameCuelist

        context.MenuItems.Add("Duplicate")
        AddHandler context.MenuItems(1).Click, AddressOf duplicateCuelist

        context.MenuItems.Add("Delete")
        AddHandler context.MenuItems(2).Click, AddressOf deleteCuelist

        context.MenuItems.Add("Clear All")
        AddHandler context.MenuItems(3).Click, AddressOf clearCuelists

        newContext.MenuItems.Add("New")
        AddHandler newContext.MenuItems(0).Click, AddressOf newList

        newContext.MenuItems.Add("Clear All")
        AddHandler newContext.MenuItems(1).Click, AddressOf clearCuelists

        ' Buttons sit in a row at y = 6 with 6 px gaps: Add at x = 20, Duplicate at 20 + 64 + 6 =
        ' 90, Delete at 160. All of them fit inside the 34 px strip that Paint repaints last.
        btnAddCuelist.Bounds = New Rectangle(edgeMargin, 6, 64, lineHeight)
        btnAddCuelist.Name = "Add"
        btnAddCuelist.tooltip = "Add a new cuelist to this show."
        uiControls.Add(btnAddCuelist)

        btnDuplicateCuelist.Bounds = New Rectangle(btnAddCuelist.Bounds.Right + 6, 6, 64, lineHeight)
        btnDuplicateCuelist.Name = "Duplicate"
        btnDuplicateCuelist.tooltip = "Duplicate the selected cuelist."
        uiControls.Add(btnDuplicateCuelist)

        btnDeleteCuelist.Bounds = New Rectangle(btnDuplicateCuelist.Bounds.Right + 6, 6, 64, lineHeight)
        btnDeleteCuelist.Name = "Delete"
        btnDeleteCuelist.tooltip = "Delete the selected cuelist."
        uiControls.Add(btnDeleteCuelist)

        ' ignoreAutoRedraw is set before the first RefreshList, which reads the cues folder and so
        ' needs it to exist.
        ignoreAutoRedraw = True
        RefreshList()

        AddHandler MouseDown, AddressOf showList_MouseDown

    End Sub

    ''' <summary>
    ''' Saves the current display order as one "cuelist" pair per row. Names are XML-escaped, so
    ''' "A&amp;B" is stored as "A&amp;amp;B".
    ''' </summary>
    Public Overrides Function getState() As List(Of nameValuePair)

        Dim result As New List(Of nameValuePair)

        For Each cl As cueList In cuelists

            Dim item As New nameValuePair
            item.name = "cuelist"
            item.value = Security.SecurityElement.Escape(cl.name)

            result.Add(item)

        Next

        Return result

    End Function

    ''' <summary>
    ''' An empty state falls back to scanning the disk. Otherwise the list is rebuilt from the
    ''' state's "cuelist" entries and keeps only names whose .xml file still exists.
    ''' </summary>
    Public Overrides Sub setState(ByVal state As List(Of nameValuePair))

        If state.Count = 0 Then

            RefreshList()

        Else

            cuelists.Clear()

            For Each item As nameValuePair In state

                If item.name = "cuelist" Then

                    Dim cl As New cueList
                    cl.name = item.value

                    If My.Computer.FileSystem.FileExists(common.App_Data() & "show\cues\" & cl.name & ".xml") Then

                        ' Duplicate names in the state are ignored, so only the first occurrence
                        ' of a name becomes a row.
                        Dim bFound As Boolean = False
                        Dim clTemp As cueList

                        For i As Integer = 0 To cuelists.Count - 1

                            clTemp = cuelists(i)

                            If clTemp.name = cl.name Then

                                bFound = True
                                Exit For

                            End If

                        Next

                        If Not bFound Then
                            cuelists.Add(cl)
                        End If

                    End If

                End If

            Next

            ' Bounds are rebuilt before sorting because sortList orders rows by bounds.Y.
            buildBounds()
            sortList(cuelists)

        End If

    End Sub

    ''' <summary>
    ''' Brings cuelists in line with the cues folder by dropping rows whose file is gone and
    ''' appending a row for each unlisted file, then re-laying out and re-sorting.
    ''' </summary>
    Public Sub RefreshList()

        ' existing file list
        Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        files = My.Computer.FileSystem.GetFiles(common.App_Data() & "show\cues\")


        ' check for any cuelists that are no longer present and remove from list
        Dim bChanged As Boolean = False
        Dim y As Integer = edgeMargin

        ' Walks backwards so RemoveAt never shifts a row that has not been checked yet.
        For i As Integer = cuelists.Count - 1 To 0 Step -1

            If Not My.Computer.FileSystem.FileExists(common.App_Data() & "show\cues\" & cuelists(i).name & ".xml") Then
                cuelists.RemoveAt(i)
            End If

        Next

        ' look for new files
        For i As Integer = 0 To files.Count - 1

            ' The name is the file name without its extension, so "Intro.v2.xml" becomes "Intro.v2".
            Dim sList As String = files(i).Split("\")(files(i).Split("\").Length - 1)
            sList = System.IO.Path.GetFileNameWithoutExtension(sList)
            Dim bFound As Boolean = False

            For j As Integer = 0 To cuelists.Count - 1

                If cuelists(j).name = sList Then
                    bFound = True
                    Exit For
                End If

            Next

            ' New files get a default row (bounds.Y = 0) and are placed by the buildBounds and
            ' sortList calls that follow.
            If Not bFound Then

                'create new entry
                Dim cl As New cueList
                cl.name = sList
                cuelists.Add(cl)
                bChanged = True

            End If

        Next

        buildBounds()
        sortList(cuelists)

        If bChanged Then
        End If

    End Sub

    ''' <summary>
    ''' Selects by name and stores the row position in showManager.index; an unknown name changes
    ''' nothing.
    ''' </summary>
    Public Sub setSelection(ByVal name As String)

        For i As Integer = 0 To cuelists.Count - 1
            If cuelists(i).name = name Then
                showManager.index = i
                Invalidate()
                Exit For
            End If
        Next

    End Sub

    Private Sub showList_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        'hover over tooltip
        For Each cl As cueList In cuelists
            ' The mouse point is shifted down by the scroll offset to match the unscrolled row
            ' bounds.
            If cl.bounds.Contains(New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)) Then
                setToolTip("Load cuelist """ & cl.name & """.", e.Location)
            End If
        Next

        'handle cuelist reordering
        If dragIndex > -1 Then

            Dim pt As Point = New Point(e.Location.X, e.Location.Y + vScrollBar.scrollPos)
            Dim tmp As cueList = cuelists(dragIndex)
            ' dragOffset keeps the grab point fixed within the row, so the row follows the cursor
            ' without jumping to it.
            tmp.bounds.Y = pt.Y - dragOffset.Y
            cuelists(dragIndex) = tmp

            'if we are no longer ordered then reorder here
            If dragIndex > 0 AndAlso _
               cuelists(dragIndex - 1).bounds.Y > cuelists(dragIndex).bounds.Y Then

                bSaveRequired = True

                If showManager.index = dragIndex - 1 Then
                    showManager.index += 1
                ElseIf showManager.index = dragIndex Then
                    showManager.index -= 1
                End If

                dragIndex -= 1
                sortList(cuelists)
                buildBounds()

            ElseIf dragIndex < cuelists.Count - 1 AndAlso _
                   cuelists(dragIndex + 1).bounds.Y < cuelists(dragIndex).bounds.Y Then

                bSaveRequired = True

                If showManager.index = dragIndex + 1 Then
                    showManager.index -= 1
                ElseIf showManager.index = dragIndex Then
                    showManager.index += 1
                End If

                dragIndex += 1
                sortList(cuelists)
                buildBounds()

            End If

        End If

    End Sub

    Private Sub showList_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        ' Vertical movement under 3 px since the press counts as a click and goes to hitTest;
        ' anything larger is treated as a drag release.
        If Math.Abs(e.Location.Y - hitPos.Y) < 3 Then
            hitTest(e.Location, e.Button)
        End If

        ' Ending the drag before buildBounds lets the dragged row settle into its slot.
        dragIndex = -1
        buildBounds()

        'get things sorted out
        If bSaveRequired Then
            ' Reorder and selection changes are saved here, once per release, not on each mouse
            ' move.
            files.save(True, False, False, False, True, "Cuelist Order Changed")
            bSaveRequired = False
        End If

        'get cuelist reloaded
        If bCuelistChanged Then
            files.save(True, False, False, False, True, "Cuelist Changed")
            bCuelistChanged = False
        End If

    End Sub

    ''' <summary>
    ''' Sorts in place by row top, then passes the resulting name order to showManager.sortCuelists
    ''' so the show's XML lists cue lists in screen order.
    ''' </summary>
    Private Sub sortList(ByVal sortList As List(Of cueList))

        sortList.Sort(Function(ByVal elementA As cueList, ByVal elementB As cueList) As Integer
                          Return elementA.bounds.Y.CompareTo(elementB.bounds.Y)
                      End Function)

        Dim names As New List(Of String)

        For i As Integer = 0 To sortList.Count - 1
            names.Add(sortList.Item(i).name)
        Next

        'tell sm to sort the list so that it can correctly output to XML
        showManager.sortCuelists(names)

    End Sub

    Private Sub showList_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try

            If refreshCount = 0 Then

            End If

            ' With no cue lists, only the background is cleared and the base paint still runs.
            If cuelists.Count = 0 Then
                e.Graphics.Clear(PanelLight.Color)
                Exit Try
            End If

            ' The scroll bar is turned on only when the last row's bottom edge passes the control
            ' height.
            If cuelists(cuelists.Count - 1).bounds.Bottom > Height Then
                vScrollBar.enabled = True
            Else
                vScrollBar.enabled = False
            End If

            refreshCount += 1
            e.Graphics.Clear(PanelLight.Color)
            ' The panel background starts under the 34 px toolbar strip and is 10 px taller than
            ' the control, so its bottom edge and corners fall below the visible area.
            uiElements.addRoundedRectangle(New Rectangle(14, 34, Bounds.Width - 28, Bounds.Height + 10), e.Graphics, PanelDim, Pens.Transparent)

            ' refreshCount cycles from 0 to 89 and then restarts.
            If refreshCount >= 90 Then
                refreshCount = 0
            End If

            Dim fnt As New Font("Arial", 10)
            Dim fBrush As SolidBrush = Nothing
            Dim sFormat As New StringFormat
            sFormat.LineAlignment = StringAlignment.Center
            Dim y As Integer = 20
            Dim fillBrush As SolidBrush

            'draw each cuelist
            For i As Integer = 0 To cuelists.Count - 1

                ' The dragged row is skipped here and drawn after the loop, so it appears above
                ' the rows it passes over.
                If i <> dragIndex Then

                    'set object colour
                    If showManager.index = i Then
                        fillBrush = ControlSelect
                        fBrush = DarkText
                    Else
                        fBrush = LightText
                        ' Unselected rows alternate fill by index parity; the selected row uses
                        ' ControlSelect with dark text.
                        If i Mod 2 = 0 Then
                            fillBrush = ContentLight
                        Else
                            fillBrush = ContentMid
                        End If
                    End If

                    'draw container
                    Dim rect As Rectangle = cuelists(i).bounds

                    If vScrollBar.enabled Then
                        rect.Y = rect.Y - vScrollBar.scrollPos
                    End If

                    uiElements.addRoundedRectangle(rect, e.Graphics, fillBrush, Pens.Black, cuelists(i).name, fBrush)

                End If

            Next

            'handle item being dragged
            If dragIndex > -1 Then

                Dim rect As Rectangle = cuelists(dragIndex).bounds

                If vScrollBar.enabled Then
                    rect.Y = rect.Y - vScrollBar.scrollPos
                End If

                uiElements.addRoundedRectangle(rect, e.Graphics, ContentLight, Pens.Black, cuelists(dragIndex).name)

            End If

            ' Repainting the top 34 px last hides any row scrolled up under the toolbar buttons.
            e.Graphics.FillRectangle(PanelLight, New Rectangle(0, 0, Width, 34))

            fnt.Dispose()
            sFormat.Dispose()


        Catch ex As Exception
            ' Errors are logged, and execution still falls through to the base paint below.
            log.logError(ex.Message, ex.StackTrace)
        End Try

        MyBase.container_Paint(sender, e)

    End Sub

    ''' <summary>
    ''' Takes client coordinates; each row is moved up by the scroll offset instead of moving the
    ''' point down. Only a left click selects, and the file name passed on gets ".xml" appended.
    ''' </summary>
    Private Sub hitTest(ByVal pt As Point, ByVal btn As MouseButtons)

        Dim idx As Integer = -1

        For Each cl As cueList In cuelists

            idx += 1
            Dim rect As Rectangle = cl.bounds
            rect.Y = rect.Y - vScrollBar.scrollPos

            If rect.Contains(pt) Then

                If btn = Windows.Forms.MouseButtons.Left Then

                    If idx <> showManager.index Then
                        bCuelistChanged = True
                    End If

                    showManager.selectCuelist(cl.name & ".xml")
                  
                End If


            End If

        Next

    End Sub

    ''' <summary>
    ''' Reports whether the point falls on any row, using the same scroll adjustment as hitTest.
    ''' </summary>
    Private Function hitButton(ByVal pt As Point) As Boolean

        For Each cl As cueList In cuelists

            Dim rect As Rectangle = cl.bounds
            rect.Y = rect.Y - vScrollBar.scrollPos

            If rect.Contains(pt) Then
                Return True
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Acts on the row under hitPos. Names containing "\" or "/" are rejected before any file work,
    ''' and the row is renamed only when files.renameCuelist returns a value above -1.
    ''' </summary>
    Private Sub renameCuelist(ByVal sender As Object, ByVal e As System.EventArgs)

        For i As Integer = 0 To cuelists.Count - 1

            Dim rect As Rectangle = cuelists(i).bounds
            rect.Y = rect.Y - vScrollBar.scrollPos

            If rect.Contains(hitPos) Then

                Dim td As New textDialog(cuelists(i).name, "Enter Cuelist Name")

                If td.ShowDialog = Windows.Forms.DialogResult.OK Then

                    If td.Value.Contains("\") Or td.Value.Contains("/") Then
                        MsgBox("Invalid Filename")
                        Return
                    End If

                    If files.renameCuelist(cuelists(i).name & ".xml", td.Value & ".xml") > -1 Then
                        Dim cl As cueList = cuelists(i)
                        cl.name = td.Value
                        cuelists(i) = cl
                        Invalidate()
                    End If

                End If

                Return

            End If

        Next
     
    End Sub

    Private Sub duplicateCuelist(ByVal sender As Object, ByVal e As System.EventArgs)

        For i As Integer = 0 To cuelists.Count - 1

            Dim rect As Rectangle = cuelists(i).bounds
            rect.Y = rect.Y - vScrollBar.scrollPos

            If rect.Contains(hitPos) Then

                ' Passes the full path of the row's file to showManager.importCuelist.
                showManager.importCuelist(common.App_Data() & "show\cues\" & cuelists(i).name & ".xml")
                Return

            End If

        Next

    End Sub

    Private Sub deleteCuelist(ByVal sender As Object, ByVal e As System.EventArgs)

        For i As Integer = 0 To cuelists.Count - 1

            Dim rect As Rectangle = cuelists(i).bounds
            rect.Y = rect.Y - vScrollBar.scrollPos

            If rect.Contains(hitPos) Then

                ' Only Yes deletes; No and Cancel both leave the list as it is.
                If MsgBox("Are you sure you want to delete " & cuelists(i).name & "?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                    showManager.deleteCuelist(cuelists(i).name)
                    cuelists.RemoveAt(i)
                    ' RefreshList runs after the local removal so the rows match whatever files
                    ' showManager left on disk.
                    RefreshList()
                End If

                Return

            End If

        Next

    End Sub

    ''' <summary>
    ''' Asks for confirmation, clears everything through showManager, then rebuilds the rows from
    ''' the folder.
    ''' </summary>
    Private Sub clearCuelists(ByVal sender As Object, ByVal e As System.EventArgs)

        If MsgBox("Are you sure you want to delete all cuelists in this show?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            showManager.clearCuelists()
            RefreshList()
        End If


    End Sub

    ''' <summary>
    ''' Starts the dialog empty and hands the name to showManager.addCuelist; this method does not
    ''' refresh the rows itself.
    ''' </summary>
    Private Sub newList(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim td As New textDialog("", "Enter Cuelist Name")

        If td.ShowDialog = Windows.Forms.DialogResult.OK Then
            showManager.addCuelist(td.Value)
        End If
        

    End Sub

    ''' <summary>
    ''' The row layout depends on the control size, so bounds are rebuilt on every resize.
    ''' </summary>
    Private Sub showList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        buildBounds()
    End Sub

    Private Sub btnAddCuelist_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnAddCuelist.MouseClick

        newList(sender, e)

    End Sub

    ''' <summary>
    ''' Targets the loaded cue list, found by comparing each row name plus ".xml" with
    ''' showManager.cues.path, not the row under the mouse.
    ''' </summary>
    Private Sub btnDeleteCuelist_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDeleteCuelist.MouseClick

        For i As Integer = 0 To cuelists.Count - 1

            If cuelists(i).name & ".xml" = showManager.cues.path Then

                If MsgBox("Are you sure you want to delete " & cuelists(i).name & "?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                    showManager.deleteCuelist(cuelists(i).name)
                    cuelists.RemoveAt(i)
                    RefreshList()
                    Return
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Finds the loaded cue list the same way, but raises importCuelist with the full file path
    ''' instead of calling showManager directly.
    ''' </summary>
    Private Sub btnDuplicateCuelist_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDuplicateCuelist.MouseClick

        For i As Integer = 0 To cuelists.Count - 1

            Dim cl As cueList = cuelists(i)

            If cl.name & ".xml" = showManager.cues.path Then

                RaiseEvent importCuelist(common.App_Data() & "show\cues\" & cuelists(i).name & ".xml")
                Return

            End If

        Next

    End Sub

End Class
