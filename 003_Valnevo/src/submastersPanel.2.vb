''' <summary>
''' Hosts sixteen submaster faders, each in a submasterContainer that UpdateSubmasters binds to the
''' showData submaster whose slot number matches the container's index. When a fader moves,
''' valueChanged writes the new percentage into the bound submaster. The context-menu handlers act
''' on adjustSub, the container last picked by a fader change, a left press or a right release, to
''' add, remove, track, select, rename or clear groups, then save the show through showManager.
''' Painting enables only the faders whose submaster holds groups.
''' </summary>
Public Class submastersPanel
    Inherits Valnevo.container

    'colors
    Private valueColor As Color = Color.FromArgb(150, 220, 255)
    Private highlightPen As Pen = Pens.WhiteSmoke
    Private shadowPen As Pen = Pens.DimGray

    'variables
    Private border As Integer = 5 'border width around widget

    Private buttonHeight As Integer = 15 'height of toggle buttons at bottom of widget
    Private bDragging As Boolean 'true if fader is being dragged

    Private value As Double = 0.5 'current widget value (0.0-1.0)
    Private faderRect As Rectangle 'space for fader
    Private bumpRect As Rectangle 'space for bump
    Private bumpReturn As Double 'value to return to after bump release
    Private bumping As Boolean 'true if bump is engaged

    'references
    Private showManager As showData 'reference to showData

    'submasters
    Private subContainers As New List(Of submasterContainer) 'submaster groups
    ''' <summary>
    ''' Target of every context-menu handler; it must already be set by a right-button release or
    ''' fader change before a menu item is chosen.
    ''' </summary>
    Private adjustSub As submasterContainer
    'events
    Public Event intensityChanged(ByVal value As Integer, ByVal override As Boolean)
    Public Event AddTransition(ByVal g As group, ByVal attr As Integer, ByVal length As Double, ByVal target As Integer)

    Private menu As New ContextMenu
    Private bgMenu As New ContextMenu

    ''' <summary>
    ''' Set when a fader changes or a left press hits a container, and cleared on mouse release.
    ''' </summary>
    Private bValueChange As Boolean = False

    ''' <summary>
    ''' Holds the caller's list object itself, so groups that selectFixtures adds are visible to
    ''' whoever passed it in.
    ''' </summary>
    Private selectedGroups As List(Of group)
    Public Event SelectSubmasterGroups()

    Public Sub New(ByVal sm As showData, ByVal selected As List(Of group))
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ContainerType = PanelTypes.Submasters
        Me.SetStyle(ControlStyles.ResizeRedraw Or _
    ControlStyles.DoubleBuffer Or _
    ControlStyles.AllPaintingInWmPaint, True)


        selectedGroups = selected
        'Add your initialization code after the call to InitializeComponent().
        showManager = sm

        Dim count As Integer = 0
        ' Counting 0 through 15 creates sixteen containers; UpdateSubmasterValues hardcodes the
        ' same range.
        While count <= 15
            subContainers.Add(New submasterContainer())
            subContainers.Item(subContainers.Count - 1).fader = New uiFader(Me)
            subContainers.Item(subContainers.Count - 1).fader.valueMode = uiElements.ValueMode.Value_Percent
            uiControls.Add(subContainers.Item(subContainers.Count - 1).fader)
            ' All faders share one handler, which finds the sending fader by reference.
            AddHandler subContainers.Item(subContainers.Count - 1).fader.ValueChanged, AddressOf valueChanged
            count += 1
        End While

        'size the submaster groups
        BuildSubs()

        UpdateSubmasters()

        menu.MenuItems.Add("Add Selected Fixtures")
        menu.MenuItems.Add("Remove Selected Fixtures")
        menu.MenuItems.Add("Track Fixtures")
        menu.MenuItems.Add("Select Fixtures")
        menu.MenuItems.Add("Rename")
        menu.MenuItems.Add("Clear Submaster")

        ' Handlers are bound by index, so they rely on the order of the Add calls above.
        AddHandler menu.MenuItems(0).Click, AddressOf addFixtures
        AddHandler menu.MenuItems(1).Click, AddressOf removeFixtures
        AddHandler menu.MenuItems(2).Click, AddressOf trackFixtures
        AddHandler menu.MenuItems(3).Click, AddressOf selectFixtures
        AddHandler menu.MenuItems(4).Click, AddressOf renameSubmaster
        AddHandler menu.MenuItems(5).Click, AddressOf clearSubmaster

        bgMenu.MenuItems.Add("Clear All Submasters")

        AddHandler bgMenu.MenuItems(0).Click, AddressOf clearAllSubmasters

        ignoreAutoRedraw = True 'disable automatic redraw

    End Sub

    ''' <summary>
    ''' Linear search by object identity; recording the match in adjustSub makes later menu commands
    ''' target the fader just moved.
    ''' </summary>
    Private Sub valueChanged(ByVal sender As Object, ByVal val As Double)
        Dim count As Integer = 0
        While count <= subContainers.Count - 1
            If subContainers.Item(count).fader Is sender Then
                adjustSub = subContainers.Item(count)
                adjustSub.pSubmaster.setPercentage(val)
                bValueChange = True
                Me.Invalidate()
                Exit While
            End If
            count += 1
        End While
    End Sub

    Private Sub addFixtures(ByVal sender As Object, ByVal e As System.EventArgs)
        ' An empty submaster receiving its first groups is named without saving, because this
        ' method saves once at the end, and is reset to zero so new groups don't take the old
        ' level.
        If adjustSub.pSubmaster.getGroupCount = 0 Then
            renameSub(True)
            adjustSub.pSubmaster.setPercentage(0.0)
            adjustSub.fader.Value = 0.0
        End If
        ' A group is passed to addGroup even if the submaster already holds it; how duplicates are
        ' handled is left to the submaster.
        For Each g As group In selectedGroups
            adjustSub.pSubmaster.addGroup(g)
            Invalidate()
        Next
        showManager.files.save(False, True, False, False, False, "Submaster Modified")
    End Sub

    Private Sub removeFixtures(ByVal sender As Object, ByVal e As System.EventArgs)

        For Each g As group In selectedGroups
            adjustSub.pSubmaster.removeGroup(g)
            Invalidate()
            ' Saves once per removed group, unlike addFixtures, which saves once after the loop.
            saveData("Submaster Modified", fileIO.saveType.group)
        Next
    End Sub

    Private Sub trackFixtures(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Asks each group in the submaster to track its submasters; the submaster itself is not
        ' changed here.
        Dim grps As List(Of groupValuePair) = adjustSub.pSubmaster.getGroupValues
        For Each gvp As groupValuePair In grps
            gvp.Group.trackSubmasters()
        Next
    End Sub

    Private Sub selectFixtures(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim grps As List(Of groupValuePair) = adjustSub.pSubmaster.getGroupValues
        For Each gvp As groupValuePair In grps
            ' Groups already selected are skipped, so the shared list gets no duplicates.
            If Not selectedGroups.Contains(gvp.Group) Then
                selectedGroups.Add(gvp.Group)
            End If
        Next
        RaiseEvent SelectSubmasterGroups()
    End Sub

    Private Sub renameSubmaster(ByVal sender As Object, ByVal e As System.EventArgs)
        renameSub(False)
    End Sub

    ''' <summary>
    ''' noSave is True only when addFixtures calls this, since that caller saves after adding
    ''' groups.
    ''' </summary>
    Private Sub renameSub(ByVal noSave As Boolean)
        ' An empty submaster's name is blanked so the dialog opens with an empty field.
        If adjustSub.pSubmaster.getGroupCount = 0 Then
            adjustSub.pSubmaster.name = ""
        End If
        Dim txt As New textDialog(adjustSub.pSubmaster.name, "Submaster Name")
        ' Cancelling leaves the name unchanged and skips both the save and the redraw.
        If (txt.ShowDialog = DialogResult.OK) Then
            adjustSub.pSubmaster.name = txt.Value
            If noSave = False Then
                saveData("Submaster Renamed", fileIO.saveType.group)
            End If
            Invalidate()
        End If
    End Sub

    Private Sub clearSubmaster(ByVal sender As Object, ByVal e As System.EventArgs)
        adjustSub.pSubmaster.clear()
        Invalidate()
        saveData("Submaster Cleared", fileIO.saveType.group)
    End Sub

    Private Sub clearAllSubmasters(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only Yes clears; No and Cancel both leave every submaster as it was.
        If MsgBox("Are you sure you want to clear all submasters?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            Dim count As Integer = 0
            While count <= subContainers.Count - 1
                subContainers.Item(count).pSubmaster.clear()
                count += 1
            End While
            Invalidate()
            saveData("Submaster Cleared", fileIO.saveType.group)
        End If
    End Sub

    Private Sub submastersPanel_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Home zeroes only the submaster under the mouse pointer, resetting both the fader and the
        ' submaster so they stay in step.
        If e.KeyCode = Keys.Home Then
            Dim p As Point = PointToClient(MousePosition)
            Dim c As Integer = 0
            While c <= subContainers.Count - 1
                If subContainers.Item(c).bounds.Contains(p) Then
                    subContainers.Item(c).fader.Value = 0.0
                    subContainers.Item(c).pSubmaster.setPercentage(0.0)
                    Invalidate()
                    Exit While
                End If
                c += 1
            End While
        End If
    End Sub

    Private Sub submastersPanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' There is no Exit For, so if several containers report a hit, the last one becomes
            ' adjustSub.
            For Each sc As submasterContainer In subContainers
                If sc.hitTest(e.Location, True) Then
                    adjustSub = sc
                    bValueChange = True
                End If
            Next
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ' Despite its name, this is True when the pointer is over any container, which selects
            ' the submaster menu; elsewhere the background menu is used.
            Dim unassigned As Boolean = False
            For Each sc As submasterContainer In subContainers
                If sc.hitTest(e.Location, True) Then
                    unassigned = True
                End If
            Next
            If unassigned Then
                ' Choosing the menu on press lets Windows Forms show the matching one when the
                ' button is released.
                ContextMenu = menu
            Else
                ContextMenu = bgMenu
            End If
        End If
    End Sub

    Private Function clamp(ByVal val As Double, ByVal min As Double, ByVal max As Double) As Double
        If val < min Then
            val = min
        End If
        If val > max Then
            val = max
        End If
        Return val
    End Function

    Private Sub outputValue(Optional ByVal bump As Boolean = False)
        If value > 1.0 Then
            value = 1.0
        End If
        If value < 0.0 Then
            value = 0.0
        End If
        ' For example, 0.5 gives CInt(32767.5) = 32768 under round-half-to-even, and 1.0 gives
        ' 65535.
        RaiseEvent intensityChanged(CInt(value * 65535), bump) 'output percentage scaled to DMX value
    End Sub

    Private Sub submastersPanel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        If e.Button = Windows.Forms.MouseButtons.Right Then
            For Each sc As submasterContainer In subContainers
                ' Unlike the press test, this passes False and stops at the first container hit.
                If sc.hitTest(e.Location, False) Then
                    adjustSub = sc
                    Exit For
                End If
            Next
        End If
        If bValueChange Then
            bValueChange = False
        End If
    End Sub

    Private Sub submastersPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        'clear background
        e.Graphics.Clear(uiElements.PanelLight.Color)

        For Each sc As submasterContainer In subContainers
            ' A container with no submaster or an empty one counts as unassigned; its fader is
            ' disabled and gets the generic tooltip.
            If Not IsNothing(sc.pSubmaster) AndAlso sc.pSubmaster.getGroupCount > 0 Then
                sc.fader.Enabled = True
                sc.fader.tooltip = sc.pSubmaster.name & " submaster. Right click for options."
            Else
                sc.fader.Enabled = False
                sc.fader.tooltip = "Unassigned submaster. Right click for options."
            End If
            ' Enabled state and tooltip are recomputed on every paint, so group changes take
            ' effect at the next Invalidate.
            sc.draw(e.Graphics)
        Next

        ' Base container painting runs after every submaster is drawn.
        MyBase.container_Paint(sender, e)
    End Sub

    Private Sub UpdateSubmasters()


        Dim c As Integer = 0
        ' For each show submaster, the inner loop looks for a container index equal to its slot; a
        ' slot of 3 binds to container 3, while slots outside 0..15 bind nowhere, and a later
        ' submaster with a repeated slot replaces the earlier one.
        While c <= showManager.getSubmasterCount - 1
            Dim s As Integer = 0
            While s <= subContainers.Count - 1
                If showManager.getSubmaster(c).slot = s Then
                    subContainers.Item(showManager.getSubmaster(c).slot).pSubmaster = showManager.getSubmaster(c)
                    Exit While
                End If
                s += 1
            End While

            c += 1
        End While
    End Sub

    Public Sub UpdateSubmasterValues()
        Dim c As Integer = 0
        While c <= 15
            ' Reads pSubmaster of all sixteen containers, so each must already be bound by
            ' UpdateSubmasters.
            subContainers(c).fader.setValueSilently(subContainers(c).pSubmaster.value)
            c += 1
        End While
        Invalidate()
    End Sub

    Private Sub submastersPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Rebuilding on every resize keeps container bounds, used by hit tests and the Home key,
        ' in line with the panel size.
        BuildSubs()
    End Sub
End Class
