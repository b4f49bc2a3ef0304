''' <summary>
''' A panel of sixteen vertical faders, one per submaster slot, that shows and edits the show's
''' submasters. The constructor creates one container and fader per slot, BuildSubs lays them out
''' (again on every resize), and UpdateSubmasters attaches each show submaster to the container at
''' its slot index. Mouse handlers record the container under the pointer in adjustSub and pick one
''' of two context menus; the menu handlers, the fader callback and the label painting all act on
''' that shared container. Changes to membership, names or contents are saved through the show data
''' after each edit.
''' </summary>
Public Class submastersPanel_Old
    Inherits Container

    Private valueColor As Color = Color.FromArgb(150, 220, 255)
    Private highlightPen As Pen = Pens.WhiteSmoke
    Private shadowPen As Pen = Pens.DimGray
    Private border As Integer = 5
    Private buttonHeight As Integer = 15

    Private bDragging As Boolean

    ''' <summary>
    ''' Level kept between 0 and 1, which outputValue scales to a 16-bit intensity.
    ''' </summary>
    Private value As Double = 0.5
    Private faderRect As Rectangle

    Private bumpRect As Rectangle
    Private bumpReturn As Double
    Private bumping As Boolean

    Private showManager As ShowData

    ''' <summary>
    ''' Index in this list equals the submaster slot number, from 0 to 15.
    ''' </summary>
    Private subContainers As New List(Of submasterContainer)
    ''' <summary>
    ''' Container that the latest fader change, left click or right-button release landed on; every
    ''' context menu handler edits this one.
    ''' </summary>
    Private adjustSub As submasterContainer

    ''' <summary>
    ''' The value argument spans 0 to 65535, as produced by outputValue.
    ''' </summary>
    Public Event intensityChanged(value As Integer, ByVal [override] As Boolean)
    Public Event AddTransition(g As Group, attr As Integer, length As Double, target As Integer)
    Public Event SelectSubmasterGroups()

    Private menu As New ContextMenu()
    Private bgMenu As New ContextMenu()

    Public Sub New(ByVal sm As ShowData, ByVal selected As List(Of Group))
        InitializeComponent()

        Me.ContainerType = Valnevo.Container.PanelTypes.Submasters
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        selectedGroups = selected
        showManager = sm
        For a = 0 To 15
            subContainers.Add(New submasterContainer)
            ' Because & binds more loosely than +, a + 1 is added first, so slot 0 gets the
            ' binding name "Submaster 1" and slot 15 gets "Submaster 16".
            subContainers(subContainers.Count - 1).fader = New FaderControl(Me, bindingPath.Append("Submaster " & a + 1))
            subContainers(subContainers.Count - 1).fader.valueMode = uiElements.ValueMode.Value_Percent
            uiControls.Add(subContainers(subContainers.Count - 1).fader)
            ' All sixteen faders share one handler, which finds the sending fader by reference.
            AddHandler subContainers(subContainers.Count - 1).fader.ValueChanged, AddressOf valueChanged
        Next


        BuildSubs()
        UpdateSubmasters()

        menu.MenuItems.Add("Add Selected Fixtures")
        menu.MenuItems.Add("Remove Selected Fixtures")
        menu.MenuItems.Add("Track Fixtures")
        menu.MenuItems.Add("Select Fixtures")
        menu.MenuItems.Add("Rename")
        menu.MenuItems.Add("Clear Submaster")
        AddHandler menu.MenuItems(0).Click, AddressOf addFixtures
        AddHandler menu.MenuItems(1).Click, AddressOf removeFixtures
        AddHandler menu.MenuItems(2).Click, AddressOf trackFixtures
        AddHandler menu.MenuItems(3).Click, AddressOf selectFixtures
        AddHandler menu.MenuItems(4).Click, AddressOf renameSubmaster
        AddHandler menu.MenuItems(5).Click, AddressOf clearSubmaster

        bgMenu.MenuItems.Add("Clear All Submasters")
        AddHandler bgMenu.MenuItems(0).Click, AddressOf clearAllSubmasters

        ignoreAutoRedraw = True
    End Sub

    Private bValueChange As Boolean = False
    ''' <summary>
    ''' Scans the containers for the fader that raised the event, makes it the current container and
    ''' pushes the new level into its submaster; it stops at the first match.
    ''' </summary>
    Private Sub valueChanged(ByVal sender As Object, ByVal val As Double)
        For a = 0 To subContainers.Count - 1
            If subContainers(a).fader Is sender Then
                adjustSub = subContainers(a)
                adjustSub.pSubmaster.setPercentage(val)
                bValueChange = True
                Invalidate()
                Return
            End If
        Next
    End Sub
    Private Sub addFixtures(ByVal sender As Object, ByVal e As System.EventArgs)
        ' On the first assignment to an empty submaster, the name prompt runs without saving and
        ' the level is zeroed in both the model and the fader, so a new submaster starts dark.
        If adjustSub.pSubmaster.getGroupCount = 0 Then
            renameSub(True)
            adjustSub.pSubmaster.setPercentage(0)
            adjustSub.fader.Value = 0
        End If
        For Each g As Group In selectedGroups
            adjustSub.pSubmaster.addGroup(g)
            Invalidate()
        Next
        ' One save covers all groups added in this call.
        showManager.files.save(False, True, False, False, False, "Submaster Modified")
    End Sub
    Private Sub removeFixtures(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Saves once for each removed group, not once for the batch.
        For Each g As Group In selectedGroups
            adjustSub.pSubmaster.removeGroup(g)
            Invalidate()
            saveData("Submaster Modified", FileIO.saveType.group)
        Next
    End Sub
    Private Sub trackFixtures(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim groups As List(Of groupValuePair) = adjustSub.pSubmaster.getGroupValues
        ' Asks every group in this submaster to track submasters; nothing is saved here.
        For Each gv In groups
            gv.Group.trackSubmasters()
        Next
    End Sub
    Private Sub selectFixtures(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim groups As List(Of groupValuePair) = adjustSub.pSubmaster.getGroupValues
        For Each gv In groups
            ' Merges the submaster's groups into the shared selection without adding duplicates,
            ' then signals listeners to pick up the new selection.
            If Not selectedGroups.Contains(gv.Group) Then selectedGroups.Add(gv.Group)
        Next
        RaiseEvent SelectSubmasterGroups()
    End Sub
    Private Sub renameSubmaster(ByVal sender As Object, ByVal e As System.EventArgs)
        renameSub(False)
    End Sub
    Private Sub renameSub(ByVal noSave As Boolean)
        ' An empty submaster's old name is blanked so the prompt opens empty; the name changes
        ' only if the dialog returns OK.
        If adjustSub.pSubmaster.getGroupCount = 0 Then adjustSub.pSubmaster.name = ""
        Dim t As New TextDialog(adjustSub.pSubmaster.name, "Submaster Name")
        If t.ShowDialog = Windows.Forms.DialogResult.OK Then
            adjustSub.pSubmaster.name = t.Value
            If Not noSave Then saveData("Submaster Renamed", FileIO.saveType.group)
            Invalidate()
        End If
    End Sub
    Private Sub clearSubmaster(ByVal sender As Object, ByVal e As System.EventArgs)

        adjustSub.pSubmaster.clear()
        Invalidate()
        saveData("Submaster Cleared", FileIO.saveType.group)
    End Sub
    Private Sub clearAllSubmasters(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only Yes clears; No and Cancel leave every submaster as it was. One save follows
        ' clearing all slots.
        If MsgBox("Are you sure you want to clear all submasters?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            For index = 0 To subContainers.Count - 1
                subContainers(index).pSubmaster.clear()
            Next
            Invalidate()
            saveData("Submaster Cleared", FileIO.saveType.group)
        End If
    End Sub
    Private Sub submastersPanel_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Home Then
            ' MousePosition is in screen coordinates, so it is converted to panel coordinates
            ' before the hit test.
            Dim pt As Point = PointToClient(MousePosition)
            For a = 0 To subContainers.Count - 1
                If subContainers(a).bounds.Contains(pt) Then
                    ' The Home key zeroes only the first fader whose bounds contain the pointer,
                    ' in both the control and the submaster.
                    subContainers(a).fader.Value = 0
                    subContainers(a).pSubmaster.setPercentage(0)
                    Invalidate()
                    Exit Sub
                End If
            Next
        End If
    End Sub
    Private selectedGroups As List(Of Group)
    Private bindingPath As BindingPath = New BindingPath("Submasters Panel")
    Private Sub submastersPanel_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' There is no early exit, so if bounds overlapped the last matching container would
            ' win.
            For Each m In subContainers
                If m.hitTest(e.Location, True) Then
                    adjustSub = m
                    bValueChange = True
                End If
            Next
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            Dim hitSub As Boolean = False
            For Each m In subContainers
                If m.hitTest(e.Location, True) Then
                    hitSub = True
                End If
            Next
            ' A right click over a fader gets the per-submaster menu; anywhere else gets the
            ' clear-all menu.
            If hitSub Then
                Me.ContextMenu = menu
            Else
                Me.ContextMenu = bgMenu
            End If
        End If
    End Sub
    ''' <summary>
    ''' Limits val to the range min to max; for example clamp(1.2, 0, 1) returns 1.
    ''' </summary>
    Private Function clamp(val As Double, min As Double, max As Double) As Double
        If val < min Then val = min
        If val > max Then val = max
        Return val
    End Function
    Private Sub outputValue(Optional ByVal bump As Boolean = False)
        If value > 1 Then value = 1
        If value < 0 Then value = 0
        ' For example, value 0.5 gives 32767.5, which CInt rounds half to even, giving 32768.
        RaiseEvent intensityChanged(CInt(value * 65535), bump)
    End Sub
    Private Sub submastersPanel_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            For Each m In subContainers
                ' Records the container under the pointer on right-button release, so the
                ' submaster menu acts on the fader that was clicked.
                If m.hitTest(e.Location, False) Then
                    adjustSub = m
                    Exit For
                End If
            Next
        End If
        If bValueChange Then bValueChange = False
    End Sub

    Private Sub submastersPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(uiElements.PanelLight.Color)
        For Each m In subContainers
            ' Faders are enabled only when their slot holds a submaster with at least one group;
            ' the tooltips follow the same test.
            If Not IsNothing(m.pSubmaster) AndAlso m.pSubmaster.getGroupCount > 0 Then
                m.fader.Enabled = True
                m.fader.tooltip = m.pSubmaster.name & " submaster. Right click for options."
            Else
                m.fader.Enabled = False
                m.fader.tooltip = "Unassigned submaster. Right click for options."
            End If
            m.draw(e.Graphics)
        Next
        ' Base container painting runs after the slot labels are drawn.
        MyBase.container_Paint(sender, e)
    End Sub

    Private Sub UpdateSubmasters()
        For a = 0 To showManager.getSubmasterCount - 1
            For b = 0 To subContainers.Count - 1
                ' The inner loop only matches when slot is between 0 and 15, so a submaster with
                ' any other slot is never attached; if two share a slot, the later one replaces
                ' the earlier.
                If showManager.getSubmaster(a).slot = b Then
                    subContainers(showManager.getSubmaster(a).slot).pSubmaster = showManager.getSubmaster(a)
                    Exit For
                End If
            Next
        Next
    End Sub
    Private Sub BuildSubs()
        Dim labelwidth As Integer = 30
        Dim gap As Integer = CInt(Me.Width * 0.02)
        ' Example: Width 830 and Height 200 give gap CInt(16.6) = 17 and fader width CInt(800 / 16
        ' - 17) = 33, so x advances 50 per slot starting at 30.
        Dim width As Integer = CInt((Me.Width - labelwidth) / 16 - gap)
        Dim y As Integer = CInt(Me.Height * 0.05)
        ' With Height 200, faders run from y = 10 for 160 pixels, leaving the bottom 30 pixels for
        ' labels.
        Dim height As Integer = CInt(Me.Height * 0.8)
        Dim x As Integer = labelwidth
        For a As Integer = 0 To 15
            subContainers(a).bounds = New Rectangle(x, y, width, height)
            subContainers(a).fader.Bounds = subContainers(a).bounds
            subContainers(a).fader.Orientation = Orientation.Vertical
            ' The label area starts half a gap to the left and is one gap wider than the fader, so
            ' text centred in it sits under the fader and spans the gutters.
            subContainers(a).textBounds = New Rectangle(CInt(x - (gap * 0.5)), y + height, width + gap, Me.Height - (y + height))
            x += width + gap
        Next
    End Sub
    Public Sub UpdateSubmasterValues()
        For a = 0 To 15
            ' Copies each model value into its fader through setValueSilently instead of setting
            ' Value; every one of the 16 slots needs a submaster attached.
            subContainers(a).fader.setValueSilently(subContainers(a).pSubmaster.value)
        Next
        Invalidate()
    End Sub
    Private Sub submastersPanel_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        BuildSubs()
    End Sub

End Class

''' <summary>
''' Layout, label format, fader and attached submaster for one slot of the panel.
''' </summary>
Public Class submasterContainer
    Public bounds As Rectangle
    Public textBounds As Rectangle
    Public pSubmaster As Submaster
    Public fader As FaderControl
    Private sf As StringFormat
    ''' <summary>
    ''' Shared, so all containers draw labels with the same font instance.
    ''' </summary>
    Private Shared labelFont As New Font("Arial", 7)
    Public Sub New()
        sf = New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
    End Sub

    ''' <summary>
    ''' Empty submasters are labelled Unassigned in a dimmer brush. Any exception while drawing is
    ''' logged rather than raised, so painting carries on to the remaining slots.
    ''' </summary>
    Public Sub draw(gr As Graphics)
        Try
            If pSubmaster.getGroupCount = 0 Then
                gr.DrawString("Unassigned", labelFont, uiElements.ContentLight, textBounds, sf)
            Else
                gr.DrawString(pSubmaster.name, labelFont, uiElements.LightText, textBounds, sf)
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The result depends only on whether bounds contain the point; adjustValue does not change it.
    ''' </summary>
    Public Function hitTest(pt As Point, adjustValue As Boolean) As Boolean
        If bounds.Contains(pt) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
