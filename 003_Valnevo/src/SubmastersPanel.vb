' Shows a show's submasters as paged faders beside a master fader, and lets the user edit them
' through right-click menus. The shared ShowData submaster collection is the source: each change
' to it rebuilds one SubmasterControl per submaster, and the page preview then decides which of
' them fill the layout grid. A right-click records the submaster under the pointer in
' adjustmentSubmaster, which every submaster menu handler then acts on. Edits are saved through
' saveData or the show's file manager. The master fader writes straight to the output master
' level.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Public Partial Class SubmastersPanel
    Inherits Container
#Region "Control Declars"
    ''' <summary>
    ''' Root path for this panel; each child control appends its own segment, and each submaster
    ''' gets a numbered one.
    ''' </summary>
    Private bindingPath As New BindingPath("Submasters Panel")
    Private WithEvents showManager As ShowData
    'Local control declarations are located here so they are recieved by intellisense...
    Private submasterControls As New ObservableCollection(Of SubmasterControl)
    Private submastersLayout As New HorizontalGridLayoutControl(Me, bindingPath.Append("Submasters Layout"))
    Private WithEvents submasterPagePreview As New SubmasterPagePreviewControl(Me, bindingPath.Append("Submaster Pages"))
    Private WithEvents previousPageButton As ButtonControl = New ButtonControl(Me, bindingPath.Append("Previous Page"))
    Private WithEvents nextPageButton As ButtonControl = New ButtonControl(Me, bindingPath.Append("Next Page"))
    Private WithEvents masterFader As SubmasterControl = New SubmasterControl(Me, bindingPath.Append("Master"))
    Private menu As New ContextMenu, bgMenu As New ContextMenu
#End Region
#Region "Properties"
    Private _submastersPerPage As Integer = 8
    ''' <summary>
    ''' Must stay positive, because layoutControls divides the usable width by it. Setting it also
    ''' tells the preview and lays the panel out again.
    ''' </summary>
    Property SubmastersPerPage As Integer
        Get
            Return _submastersPerPage
        End Get
        Set(value As Integer)
            _submastersPerPage = value
            submasterPagePreview.SubmastersPerPage = value
            layoutControls()
        End Set
    End Property
    Private _pageButtonWidth As Integer = 32
    Property PageButtonWidth As Integer
        Get
            Return _pageButtonWidth
        End Get
        Set(value As Integer)
            _pageButtonWidth = value
            layoutControls()
        End Set
    End Property
#End Region
#Region "Events"
    Public Event SelectSubmasterGroups()
#End Region
#Region "Constructor / Init"
    Sub New(ByVal sm As ShowData)
        InitializeComponent()
        ContainerType = PanelTypes.Submasters
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        ignoreAutoRedraw = True
        showManager = sm  'Load the show manager.

        'Add Controls
        uiControls.Add(submastersLayout)
        uiControls.Add(submasterPagePreview)
        uiControls.Add(masterFader)
        uiControls.Add(previousPageButton)
        uiControls.Add(nextPageButton)
        ' Layout runs before submasters are loaded, so the grid has its size before any page fills
        ' it.
        layoutControls()

        'Wire Events
        AddHandler showManager.submasters.CollectionChanged, AddressOf submasters_CollectionChanged
        ' After hooking CollectionChanged, the controls are built once here by hand, because no
        ' change event fires for submasters that already exist.
        loadSubmasters()  'Load the Submasters

        'Load Graphic
        masterFader.Label.Text = "Master"
        nextPageButton.buttonUpResource = "rightArrowB.png"
        previousPageButton.buttonUpResource = "leftArrowB.png"
        AddHandler masterFader.Fader.ValueChanged, AddressOf masterFader_ValueChanged
        'Setup Context Menu
        'Submaster context menu
        menu.MenuItems.Add("Add Selected Fixtures")
        menu.MenuItems.Add("Remove Selected Fixtures")
        menu.MenuItems.Add("Track Fixtures")
        menu.MenuItems.Add("Select Fixtures")
        menu.MenuItems.Add("Rename")
        menu.MenuItems.Add("Clear Submaster")
        ' Handlers are tied to menu items by position, so these indices must match the order of
        ' the Add calls above.
        AddHandler menu.MenuItems(0).Click, AddressOf addFixtures
        AddHandler menu.MenuItems(1).Click, AddressOf removeFixtures
        AddHandler menu.MenuItems(2).Click, AddressOf trackFixturesHandler
        AddHandler menu.MenuItems(3).Click, AddressOf selectFixturesHandler
        AddHandler menu.MenuItems(4).Click, AddressOf renameSubmaster
        AddHandler menu.MenuItems(5).Click, AddressOf clearSubmaster
        'Background Context Menu
        bgMenu.MenuItems.Add("Clear All Submasters")
        AddHandler bgMenu.MenuItems(0).Click, AddressOf clearAllSubmasters
        ' The master starts at full level, which is also the initial blackoutReturn value.
        masterFader.Fader.setValueSilently(1)
    End Sub
#End Region
#Region "Context Menu Functions"
    'Clicked to contextmenu
    Dim adjustmentSubmaster As SubmasterControl
    Private Sub selectFixturesHandler(ByVal sender As Object, ByVal e As EventArgs)
        selectFixtures(adjustmentSubmaster.Submaster)
    End Sub
    Private Sub trackFixturesHandler(ByVal sender As Object, ByVal e As EventArgs)
        trackFixtures(adjustmentSubmaster.Submaster)
    End Sub
    Private Sub clearAllSubmasters(ByVal sender As Object, ByVal e As EventArgs)
        If MsgBox("Are you sure you want to clear all submasters?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            ' Clears the data first and then blanks every control label, so hidden pages show
            ' empty labels too.
            For i As Integer = 0 To showManager.submasters.Count - 1  'Just clear every submaster when clear all is clicked.
                showManager.submasters.Item(i).clear()
            Next
            For i As Integer = 0 To submasterControls.Count - 1
                submasterControls.Item(i).Label.Text = ""
            Next
            Invalidate()
            saveData("Submaster Cleared", FileIO.saveType.group)
        End If
    End Sub
    Private Sub clearSubmaster(ByVal sender As Object, ByVal e As EventArgs)
        adjustmentSubmaster.Submaster.clear()
        adjustmentSubmaster.Label.Text = ""
        Invalidate()
        saveData("Submaster Cleared", FileIO.saveType.group)
    End Sub
    Private Sub renameSubmaster(ByVal sender As Object, ByVal e As EventArgs)
        renameSub()
    End Sub
    ''' <summary>
    ''' Adds only groups that are not yet selected, so a group shared by several submasters is never
    ''' listed twice and the earlier selection stays intact.
    ''' </summary>
    Private Sub selectFixtures(ByVal currentSub As Submaster)
        'Don't Clear the selection, just add to it...
        For Each gv As groupValuePair In currentSub.getGroupValues()
            If Not showManager.selectedGroups.Contains(gv.Group) Then
                showManager.selectedGroups.Add(gv.Group)
            End If
        Next
        RaiseEvent SelectSubmasterGroups()
    End Sub
    ''' <summary>
    ''' Each group in the submaster is asked to track submasters, so tracking spans every fixture
    ''' group it holds.
    ''' </summary>
    Private Sub trackFixtures(ByVal currentSub As Submaster)
        For Each gv As groupValuePair In currentSub.getGroupValues()
            gv.Group.trackSubmasters()
        Next
    End Sub
    Private Sub removeFixtures(ByVal sender As Object, ByVal e As EventArgs)
        For Each group In showManager.selectedGroups
            adjustmentSubmaster.Submaster.removeGroup(group)
            Invalidate()
            saveData("Submaster Modified", FileIO.saveType.group)
        Next
    End Sub
    Private Sub addFixtures(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty submaster is being filled for the first time. It is named with noSave set so
        ' the single save at the end covers it, and its level is zeroed so the new fixtures do not
        ' light at once.
        If adjustmentSubmaster.Submaster.getGroupCount() = 0 Then
            renameSub(True)
            adjustmentSubmaster.Submaster.setPercentage(0)
            adjustmentSubmaster.Fader.Value = 0
        End If
        For Each group In showManager.selectedGroups
            adjustmentSubmaster.Submaster.addGroup(group)
        Next
        Invalidate()
        showManager.files.save(False, True, False, False, False, "Submaster Modified")
    End Sub
#End Region
#Region "Handle Submasters"
    ''' <summary>
    ''' An empty submaster loses its old name and label first, so the dialog opens blank. A
    ''' cancelled dialog changes nothing and saves nothing.
    ''' </summary>
    Private Sub renameSub(Optional ByVal noSave As Boolean = False)
        If adjustmentSubmaster.Submaster.getGroupCount() = 0 Then
            adjustmentSubmaster.Name = ""
            adjustmentSubmaster.Label.Text = ""
        End If
        Dim td As New TextDialog(adjustmentSubmaster.Name, "Submaster Name")
        If td.ShowDialog() = Windows.Forms.DialogResult.OK Then
            adjustmentSubmaster.Submaster.name = td.Value
            adjustmentSubmaster.Label.Text = td.Value
            If Not noSave Then
                saveData("Submaster Renamed", FileIO.saveType.group)
            End If
            Invalidate()
        End If
    End Sub
    Private Sub masterFader_ValueChanged(ByVal sender As Object, ByVal value As Double)
        showManager.outputData.Master = value
    End Sub
    Private Sub submasters_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        loadSubmasters()
    End Sub
    ''' <summary>
    ''' Rebuilds every control from scratch on any collection change, whatever kind of change it is.
    ''' Control i gets label, submaster, level and fader name i+1 from submaster i. Both binding
    ''' actions route back to this panel's track and select logic.
    ''' </summary>
    Private Sub loadSubmasters()
        submasterControls.Clear()
        For i As Integer = 0 To showManager.submasters.Count - 1
            Dim sc As New SubmasterControl(Me, bindingPath.Append("Submaster " & (i + 1)))
            sc.Dock = DockStyle.Fill
            sc.Label.Text = showManager.submasters(i).name
            sc.Submaster = showManager.submasters(i)
            sc.Value = showManager.submasters(i).value
            sc.Fader.Name = (i + 1).ToString
            AddHandler sc.BindingActionA, AddressOf SubmasterActionA
            AddHandler sc.BindingActionB, AddressOf SubmasterActionB
            submasterControls.Add(sc)
        Next
        ' The preview gets the same collection, and its page goes back to 0, because the old page
        ' may no longer exist after the rebuild.
        submasterPagePreview.Submasters = showManager.submasters
        submasterPagePreview.CurrentPage = 0
    End Sub
    Private Sub SubmasterActionA(ByVal sender As Object, ByVal value As Double)
        ' The sender is the SubmasterControl whose binding fired, so its Submaster is the one to
        ' act on.
        Dim submaster As Submaster = CType(sender, SubmasterControl).Submaster
        trackFixtures(submaster)
    End Sub
    Private Sub SubmasterActionB(ByVal sender As Object, ByVal value As Double)
        Dim submaster As Submaster = CType(sender, SubmasterControl).Submaster
        selectFixtures(submaster)
    End Sub
#End Region
#Region "Layout"
    ''' <summary>
    ''' A fixed 100-pixel strip on the right holds the master fader. For example, Width 905 and 8
    ''' per page give (905-100)/8 = 100.625, which rounds to 101 when stored as an Integer, so the
    ''' grid is 808 wide. The master fader then starts at 818 and is 80 wide.
    ''' </summary>
    Private Sub layoutControls()
        Dim padding As Integer = 100
        Dim submasterWidth As Integer = ((Me.Width - padding) / SubmastersPerPage)
        With submastersLayout
            .X = 0
            .Y = 0
            .Width = (submasterWidth * SubmastersPerPage)
            ' With Height 300 and PageButtonWidth 32, the grid is 268 high, leaving a 32-pixel row
            ' below it for the preview and the page buttons.
            .Height = Me.Height - PageButtonWidth
            .Margin = 5
            .Background = uiElements.PanelMid
        End With

        With submasterPagePreview
            .X = 0
            .Y = submastersLayout.Bounds.Bottom
            ' The preview leaves two button widths at the right of the grid: with a 808 grid it
            ' spans 0–744, and the buttons sit at 744 and 776, ending flush with the grid at 808.
            .Width = submastersLayout.Width - PageButtonWidth * 2
            .Height = Me.Height - submastersLayout.Height
        End With
        With masterFader
            .X = submastersLayout.Bounds.Right + 10
            .Y = 5
            .Width = padding - 20
            .Height = Me.Height - 10
        End With
        With previousPageButton
            .X = submasterPagePreview.Bounds.Right
            .Y = submastersLayout.Bounds.Bottom
            .Width = PageButtonWidth
            .Height = submasterPagePreview.Height
        End With
        With nextPageButton
            .X = previousPageButton.Bounds.Right
            .Y = submastersLayout.Bounds.Bottom
            .Width = PageButtonWidth
            .Height = submasterPagePreview.Height
        End With

        Invalidate()
    End Sub
    Private Sub SubmastersPanel_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        layoutControls()
    End Sub
    Private Sub SubmastersPanel_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(uiElements.ContentDark.Color)
        MyBase.container_Paint(sender, e)
    End Sub
    Private Sub nextPageButton_MouseUp(sender As Object, e As MouseEventArgs) Handles nextPageButton.MouseUp
        ' The page changes only if the press began on this button, so releasing a drag over it
        ' does nothing.
        If nextPageButton.mouseButtonDown Then
            submasterPagePreview.CurrentPage += 1
        End If
    End Sub

    Private Sub previousPageButton_MouseUp(sender As Object, e As MouseEventArgs) Handles previousPageButton.MouseUp
        If previousPageButton.mouseButtonDown Then
            submasterPagePreview.CurrentPage -= 1
        End If
    End Sub
    ''' <summary>
    ''' Page e shows controls SubmastersPerPage*e up to that plus SubmastersPerPage-1. For example,
    ''' page 1 with 8 per page and 10 submasters shows controls 8 and 9, then six empty cells, so
    ''' the grid always holds a full row.
    ''' </summary>
    Private Sub submasterPagePreview_PageSelected(ByVal sender As Object, ByVal e As Integer) Handles submasterPagePreview.PageSelected
        submastersLayout.ClearControls()
        Dim startVal As Integer = (SubmastersPerPage * e)
        ' Layout is held off while cells are added, so the grid arranges them once at the end.
        submastersLayout.SuspendLayout()
        For i As Integer = startVal To (startVal + SubmastersPerPage - 1)
            If i <= submasterControls.Count - 1 Then
                submastersLayout.AddControl(submasterControls.Item(i))
            Else
                submastersLayout.AddControl((New CellControl(Me, bindingPath.Append("Empty Cell"))))
            End If
        Next
        submastersLayout.ResumeLayout()
        Invalidate()
    End Sub
    Private Sub SubmastersPanel_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Searches the grid's cells for one under the pointer whose first child is a
        ' SubmasterControl. A hit picks the submaster menu, and a miss picks the background menu.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            'Work out which submaster control was right clicked...
            Dim submaster As Boolean = False
            For Each item In submastersLayout.uiControls
                If item.Bounds.Contains(e.Location) And item.GetType Is GetType(CellControl) Then
                    Dim currentCell As CellControl = item
                    If currentCell.uiControls.Count > 0 Then
                        If currentCell.uiControls(0).GetType Is GetType(SubmasterControl) Then
                            Dim currentSub As SubmasterControl = currentCell.uiControls(0)
                            adjustmentSubmaster = currentSub
                            submaster = True
                            Exit For
                        End If
                    End If
                End If
            Next
            If submaster Then
                Me.ContextMenu = menu
            Else
                Me.ContextMenu = bgMenu
            End If
        End If
    End Sub
    ''' <summary>
    ''' Saves once more on teardown and detaches from the shared collection, so later changes to it
    ''' no longer rebuild controls on a disposed panel.
    ''' </summary>
    Private Sub SubmastersPanel_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        saveData("Submasters Updated", FileIO.saveType.group)
        RemoveHandler showManager.submasters.CollectionChanged, AddressOf submasters_CollectionChanged
    End Sub
#End Region
    ''' <summary>
    ''' Level to restore when the blackout action is used again. It starts at full.
    ''' </summary>
    Dim blackoutReturn As Double = 1.0
    ''' <summary>
    ''' Only positive action values count. A lit master stores its level and drops to 0, and a dark
    ''' master comes back to the stored level. For example, 0.7 goes to 0 and then back to 0.7,
    ''' while a master first dragged to 0 by hand comes back to 1.0 or to the last stored level.
    ''' </summary>
    Private Sub masterFader_BindingActionA(sender As Object, value As Double) Handles masterFader.BindingActionA
        If value > 0 Then
            If masterFader.Value > 0 Then
                Dim storedValue = masterFader.Value
                masterFader.Value = 0
                blackoutReturn = storedValue
            Else
                masterFader.Value = blackoutReturn
            End If
        End If
    End Sub
End Class
