''' <summary>
''' Shows a list of objects as a vertical stack of selectable, closable and reorderable item
''' buttons, split into pages that are browsed with two small "&lt;" and "&gt;" buttons. setList
''' rebuilds one uiOrderableListItem per object, in the same order, and wires each item's events to
''' private handlers. Each handler finds the sender's index in buttons and re-raises the event with
''' the object at that index in objectList, so the two lists must stay parallel. layout recomputes
''' the page size from the control height, shows only the current page's items and runs again on
''' resize, page change or list rebuild.
''' </summary>
Public Class uiListItemStack(Of objectType)
    Inherits uiControl

    Public buttonUpResource As String 'Holds coordinates to a buttonUp resource.
    Public buttonDownResource As String 'Holds coordinates to a buttonDown resource.
    Private buttonDown As Boolean
    Public bgColor As Color = Color.Gray 'Stores default (thumbnail) color - Note: Change this if you want different background.
    ''' <summary>
    ''' Pixel height given to each item button; layout also uses it to work out how many items fit
    ''' on a page.
    ''' </summary>
    Public itemHeight As Integer = 25
    Public objectList As New List(Of objectType)
    Public buttons As New List(Of uiOrderableListItem)
    Public Event ListChanged()
    Public Event ItemRemoved(ByVal item As Object)
    Public Event ItemToggled(ByVal item As Object, ByVal value As Boolean)
    Public Event ItemGroupSelect(ByVal item As Object)
    Public Event ItemGroupUpdate(ByVal item As Object)
    Public Event ItemMoveUp(ByVal item As Object)
    Public Event ItemMoveDown(ByVal item As Object)
    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public usePages As Boolean = True
    ''' <summary>
    ''' Zero-based current page; layout resets it to 0 when it is past the last page.
    ''' </summary>
    Private pageNumber As Integer = 0
    Private pageSize As Integer = 0
    Private pageCount As Integer = 0
    Private pageButtonHeight As Integer = 15

    ''' <summary>
    ''' Returns the object paired with the first selected button, or Nothing (the default of
    ''' objectType) when no button is selected.
    ''' </summary>
    Public ReadOnly Property SelectedItem() As objectType
        Get
            For i = 0 To buttons.Count - 1
                If buttons(i).Selected = True Then
                    Return objectList(i)
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Property SelectedIndex() As Integer
        Get
            For i = 0 To buttons.Count - 1
                If buttons(i).Selected = True Then
                    Return i
                End If
            Next
            Return -1
        End Get
        Set(ByVal value As Integer)
            For Each button In buttons
                button.Selected = False
            Next
            buttons.Item(value).Selected = True
        End Set
    End Property

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)
        prevPageButton = New uiButton(Parent)
        nextPageButton = New uiButton(Parent)
        ' The page buttons go into this control's uiControls, while list items are added to
        ' Parent.uiControls.
        uiControls.Add(prevPageButton)
        uiControls.Add(nextPageButton)
        prevPageButton.Name = "<"
        nextPageButton.Name = ">"
    End Sub

    ''' <summary>
    ''' The list is kept by reference, so removals in onClose also change the caller's list. Changes
    ''' made to it elsewhere are not shown until setList is called again.
    ''' </summary>
    Public Sub setList(ByVal objectList As List(Of objectType))
        Me.objectList = objectList
        ' Unhooks and removes the old items first, so discarded buttons no longer raise events
        ' here or stay on the parent.
        For Each button In buttons
            RemoveHandler button.itemClicked, AddressOf onClick
            RemoveHandler button.itemClosed, AddressOf onClose
            RemoveHandler button.itemToggled, AddressOf onToggle
            RemoveHandler button.itemSelectGroups, AddressOf onSelectGroups
            RemoveHandler button.itemUpdateGroups, AddressOf onUpdateGroups
            RemoveHandler button.itemMoveUp, AddressOf onMoveUp
            RemoveHandler button.itemMoveDown, AddressOf onMoveDown
            Parent.uiControls.Remove(button)
        Next
        buttons.Clear()
        For Each elem In objectList
            Dim oli As New uiOrderableListItem(Parent)
            AddHandler oli.itemClicked, AddressOf onClick
            AddHandler oli.itemClosed, AddressOf onClose
            AddHandler oli.itemToggled, AddressOf onToggle
            AddHandler oli.itemSelectGroups, AddressOf onSelectGroups
            AddHandler oli.itemUpdateGroups, AddressOf onUpdateGroups
            AddHandler oli.itemMoveUp, AddressOf onMoveUp
            AddHandler oli.itemMoveDown, AddressOf onMoveDown
            buttons.Add(oli)
            Parent.uiControls.Add(oli)
        Next
        ' If no rebuilt item reports itself selected, the first one is selected and
        ' SelectedIndexChanged is raised with this stack as sender.
        If SelectedIndex = -1 And buttons.Count > 0 Then
            SelectedIndex = 0
            RaiseEvent SelectedIndexChanged(Me, New System.EventArgs)
        End If

        layout()
        RaiseEvent ListChanged()
    End Sub

    Public Sub SetToggle(ByVal index As Integer, ByVal value As Boolean)
        buttons.Item(index).ToggleValue = value
    End Sub

    Private Sub layout()
        If buttons.Count > 0 Then
            Dim padding As Integer = 3
            Dim start As New Point(Bounds.X, Bounds.Y + padding)
            ' Items that fit below the page-button strip: for Height 200, padding 3 and
            ' pageButtonHeight 15, Floor((200 - 21) / 28) = 6. With 14 items, pageCount =
            ' Ceiling(14 / 6) = 3, and page index 2 shows items 12 and 13.
            pageSize = Math.Floor((Height - (pageButtonHeight + padding * 2)) / (itemHeight + padding))
            pageCount = Math.Ceiling(buttons.Count / pageSize)
            If pageNumber >= pageCount Then pageNumber = 0
            Dim startIndex As Integer = (pageSize * pageNumber)

            ' The page buttons sit in the bottom corners; their bounds are only set while the list
            ' has items.
            prevPageButton.Bounds = New Rectangle(Me.X, Me.Bounds.Bottom - (pageButtonHeight + (padding * 2)), pageButtonHeight, pageButtonHeight)
            nextPageButton.Bounds = New Rectangle(Me.Bounds.Right - pageButtonHeight, Me.Bounds.Bottom - (pageButtonHeight + (padding * 2)), pageButtonHeight, pageButtonHeight)

            For i = 0 To buttons.Count - 1
                If i >= startIndex And i < startIndex + pageSize Then
                    buttons.Item(i).Visible = True
                    ' Each item is Bounds.Width - 6 wide, so after the first item start.X has
                    ' already moved past the right edge once padding is added. The wrap test then
                    ' moves every later item to a new row, itemHeight + padding lower, giving one
                    ' item per row.
                    start.X += padding
                    ' Item captions are refreshed from objectList on every layout, using ToString.
                    buttons.Item(i).Name = objectList(i).ToString()
                    buttons.Item(i).Width = Bounds.Width - padding * 2
                    buttons.Item(i).Height = itemHeight
                    If buttons.Item(i).Bounds.Width + start.X > Bounds.Right Then
                        start = New Point(Bounds.X + padding, start.Y + buttons.Item(i).Bounds.Height + padding)
                    End If
                    buttons.Item(i).Location = start
                    start.X += buttons.Item(i).Bounds.Width
                    buttons.Item(i).Control_Resize(Me, New EventArgs)
                    If i > startIndex + pageSize Then
                        Exit For
                    End If
                Else
                    buttons.Item(i).Visible = False
                End If
            Next
            ' Repaints only this control's area of the parent.
            Parent.Invalidate(Me.Bounds)
        End If
    End Sub

    Private Sub onClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        For Each item In buttons
            item.Selected = False
        Next
        ' Here SelectedIndexChanged is raised with the clicked item as sender, not with this stack
        ' as in setList.
        DirectCast(sender, uiOrderableListItem).Selected = True
        RaiseEvent SelectedIndexChanged(sender, New EventArgs)
    End Sub

    Private Sub onClose(ByVal sender As Object, ByVal e As EventArgs)
        For i = 0 To buttons.Count - 1
            If buttons.Item(i) Is sender Then
                ' ItemRemoved fires before the object leaves objectList, so handlers still see it
                ' in the list.
                RaiseEvent ItemRemoved(objectList(i))
                objectList.RemoveAt(i)
            End If
        Next
        ' Rebuilding through setList replaces every button, re-runs layout and raises ListChanged.
        setList(objectList)
    End Sub

    Private Sub onToggle(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender is found by reference, and its index is used to read objectList. This depends
        ' on both lists having the order setList created.
        For i = 0 To buttons.Count - 1
            If buttons.Item(i) Is sender Then
                RaiseEvent ItemToggled(objectList(i), buttons(i).ToggleValue)
                Return
            End If
        Next
    End Sub

    Private Sub onSelectGroups(ByVal sender As Object, ByVal e As EventArgs)
        For i = 0 To buttons.Count - 1
            If buttons.Item(i) Is sender Then
                RaiseEvent ItemGroupSelect(objectList(i))
                Return
            End If
        Next
    End Sub

    Private Sub onUpdateGroups(ByVal sender As Object, ByVal e As EventArgs)
        For i = 0 To buttons.Count - 1
            If buttons.Item(i) Is sender Then
                RaiseEvent ItemGroupUpdate(objectList(i))
                Return
            End If
        Next
    End Sub

    Private Sub onMoveUp(ByVal sender As Object, ByVal e As EventArgs)
        For i = 0 To buttons.Count - 1
            If buttons.Item(i) Is sender Then
                RaiseEvent ItemMoveUp(objectList(i))
                Return
            End If
        Next
    End Sub

    Private Sub onMoveDown(ByVal sender As Object, ByVal e As EventArgs)
        For i = 0 To buttons.Count - 1
            If buttons.Item(i) Is sender Then
                RaiseEvent ItemMoveDown(objectList(i))
                Return
            End If
        Next
    End Sub

    Public Overrides Sub draw(ByVal gr As System.Drawing.Graphics)
        gr.FillRectangle(uiElements.PanelMid, Bounds)

        ' The page label fills the gap between the two page buttons, e.g. "2/3" for pageNumber 1
        ' of 3 pages.
        Dim pageIndicatorBounds As New Rectangle(prevPageButton.Bounds.Right, prevPageButton.Y, nextPageButton.X - (prevPageButton.Bounds.Right), pageButtonHeight)

        Dim sf As New System.Drawing.StringFormat

        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        Dim pagestring As String = (pageNumber + 1).ToString & "/" & pageCount.ToString

        gr.DrawString(pagestring, uiElements.standardFont, uiElements.LightText, pageIndicatorBounds, sf)
        sf.Dispose()
        ' Drawn after the fill and label, so the 1-pixel border lies on top of them. MyBase.draw
        ' then runs last.
        Using borderPen As New System.Drawing.Pen(uiElements.ContentDark, 1)
            gr.DrawRectangle(borderPen, Bounds)
        End Using

        MyBase.draw(gr)
    End Sub

    Private Sub uiListItemStack_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' A press only counts if it lands inside the control while it is enabled and visible. The
        ' release below then clears buttonDown and repaints.
        If Me.Bounds.Contains(e.Location) And Me.Enabled And Me.Visible Then
            buttonDown = True
            Parent.Invalidate(Me.Bounds)
        End If
    End Sub

    Private Sub uiListItemStack_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Me.Enabled And Me.Visible And buttonDown Then
            buttonDown = False
            Parent.Invalidate(Me.Bounds)
        End If
    End Sub

    ''' <summary>
    ''' Page size depends on Height, so any resize can change the page count and which items are
    ''' visible.
    ''' </summary>
    Private Sub uiListItemStack_Resize(sender As Object, e As EventArgs) Handles Me.Resized
        layout()
    End Sub

    Private WithEvents nextPageButton As uiButton
    Private WithEvents prevPageButton As uiButton

    Private Sub nextPageButton_MouseClick(sender As Object, e As MouseEventArgs) Handles nextPageButton.MouseClick
        ' Paging stops at the last page instead of wrapping around; layout then updates which
        ' items are visible.
        If pageNumber < pageCount - 1 Then
            pageNumber += 1
            layout()
        End If
    End Sub
    Private Sub prevPageButton_MouseClick(sender As Object, e As MouseEventArgs) Handles prevPageButton.MouseClick
        If pageNumber > 0 Then
            pageNumber -= 1
            layout()
        End If
    End Sub
End Class
