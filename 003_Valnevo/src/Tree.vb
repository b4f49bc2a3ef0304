' Draws a tree of groups as nested rounded boxes laid out in a near-square grid, with a strip of
' buttons along the bottom. Groups that have a profile and no children are drawn as circular beam
' gauges instead of boxes. drawGroups and hitTest walk the same tree from visibleGroups with the
' same layout arithmetic, so a click lands on the group that was painted there. Mouse and key
' handlers keep three things in step: the selected ID list, the isolated subtree and an Alt-drag
' that moves a group under a new parent. They raise SelectionChanged or ButtonPress for the host,
' and getState and setState carry the isolated group's ID so the view can be restored.
Imports System.Drawing.Drawing2D

Partial Public Class Tree
    Inherits container

    ''' <summary>
    ''' Root of the whole group tree; setState looks IDs up from here and a double-click on empty
    ''' space returns the view to it.
    ''' </summary>
    Private groups As group
    Dim highlightPen As Pen
    Dim shadowPen As Pen
    ''' <summary>
    ''' Fills that swap at each nesting level in drawGroups, so a non-hold box and its non-hold
    ''' children differ in colour.
    ''' </summary>
    Dim groupColorA As SolidBrush
    Dim groupColorB As SolidBrush
    ''' <summary>
    ''' Reset to groupColorA at each paint and passed in as the starting brush, so the root box
    ''' itself is filled with groupColorB.
    ''' </summary>
    Dim groupColor As SolidBrush
    ''' <summary>
    ''' Root of the subtree currently shown; painting, hit testing and getState all start here
    ''' rather than at groups.
    ''' </summary>
    Dim visibleGroups As group
    ''' <summary>
    ''' True while Control or Shift is down; clicks then toggle groups in the existing selection
    ''' instead of replacing it.
    ''' </summary>
    Dim bMultiSelect As Boolean
    ''' <summary>
    ''' Selected group IDs in the order they were picked; this same list object is handed to
    ''' SelectionChanged and ButtonPress handlers.
    ''' </summary>
    Dim selected As List(Of System.Guid)
    ''' <summary>
    ''' Height of the strip kept for buttons at the bottom; every group layout and hit test uses
    ''' Height minus this value.
    ''' </summary>
    Dim buttonPanelHeight As Integer
    Dim buttonHeight As Integer
    Dim buttonWidth As Integer
    Dim buttonSpacing As Integer
    ''' <summary>
    ''' One clickable button: ButtonHitTest tests bounds, and ButtonPress reports bType.
    ''' </summary>
    Private Structure GroupButton
        Dim bounds As Rectangle
        Dim name As String
        Dim bType As ButtonType
    End Structure
    ''' <summary>
    ''' Kind of button pressed, reported together with the current selection through ButtonPress.
    ''' </summary>
    Public Enum ButtonType
        Hold
        ClearTracking
        AddGroup
        AddFixture
        Delete
        Edit
        MoveToNewGroup
    End Enum
    ''' <summary>
    ''' Group under the cursor at mouse-down while Alt was held; Tree_MouseUp moves it under the
    ''' drop target.
    ''' </summary>
    Dim draggedGroup As group
    Dim dragEnabled As Boolean

    ''' <summary>
    ''' Raised when a button is clicked, carrying the live selected list rather than a copy.
    ''' </summary>
    Public Event ButtonPress(bType As ButtonType, grps As List(Of Guid))
    Private ButtonList As List(Of GroupButton)
    ''' <summary>
    ''' Raised after each selection change with the live selected list, so a handler that keeps the
    ''' reference sees later changes.
    ''' </summary>
    Public Event SelectionChanged(g As List(Of Guid))

    ''' <summary>
    ''' Returns a single showGroup pair holding the isolated group's GUID as text, the form setState
    ''' parses back.
    ''' </summary>
    Public Overrides Function getState() As List(Of nameValuePair)
        Dim lst As New List(Of nameValuePair)
        Dim nv As New nameValuePair
        nv.name = "showGroup"
        nv.value = visibleGroups.getID.ToString
        lst.Add(nv)
        Return lst
    End Function

    ''' <summary>
    ''' Restores the isolated view from a showGroup pair by searching the full tree. An ID no longer
    ''' in the tree leaves the view unchanged, and text that is not a GUID makes the Guid
    ''' constructor throw a FormatException.
    ''' </summary>
    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Valnevo.container.nameValuePair))
        For Each nv As nameValuePair In state
            If nv.name = "showGroup" Then
                Dim g As group = groups.findByID(New Guid(nv.value))
                If Not IsNothing(g) Then
                    visibleGroups = g
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Either Control or Shift turns multi-select on, and Alt turns drag mode on; each flag stays
    ''' set until Tree_KeyUp sees its modifier released.
    ''' </summary>
    Private Sub Tree_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.Control Or e.Shift Then
            bMultiSelect = True
        End If
        If e.Alt Then
            dragEnabled = True
        End If
    End Sub

    Private Sub Tree_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Multi-select is cleared only once neither Control nor Shift is held, so releasing one
        ' while the other is down keeps it on.
        If Not (e.Control Or e.Shift) Then
            bMultiSelect = False
        End If
        If Not e.Alt Then
            dragEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Buttons take priority: a click on one raises ButtonPress and leaves the selection untouched.
    ''' </summary>
    Private Sub Tree_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        If ButtonHitTest(e.Location) Then
            Invalidate()
            Exit Sub
        End If
        ' A plain left click starts a fresh selection, so clicking empty space this way clears
        ' everything. With Control or Shift held, or with another mouse button, the hit group is
        ' toggled in the existing list instead.
        If Not bMultiSelect And e.Button = Windows.Forms.MouseButtons.Left Then
            selected.Clear()
        End If
        ' Same area as tree_Paint draws into, so the hit matches the painted boxes; Nothing means
        ' the point lies outside every group.
        Dim g As group = hitTest(e.Location, visibleGroups, New Rectangle(0, 0, Width, Height - buttonPanelHeight))
        If Not IsNothing(g) Then
            If selected.Contains(g.getID) Then
                selected.Remove(g.getID)
            Else
                selected.Add(g.getID)
            End If
        End If
        RaiseEvent SelectionChanged(selected)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Isolates the double-clicked group, making it the root of the view and the only selection;
    ''' double-clicking outside any group goes back to the full tree. The change is saved as UI
    ''' state and SelectionChanged fires either way.
    ''' </summary>
    Private Sub Tree_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        selected.Clear()
        Dim g As group = hitTest(e.Location, visibleGroups, New Rectangle(0, 0, Width, Height - buttonPanelHeight))
        If Not IsNothing(g) Then
            selected.Add(g.getID)
            visibleGroups = g
        Else
            visibleGroups = groups
        End If
        saveData("Group Isolation Changed", fileIO.saveType.ui)
        RaiseEvent SelectionChanged(selected)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Merges IDs into the selection without creating duplicates, even when lst repeats an ID, and
    ''' raises SelectionChanged even if nothing was added.
    ''' </summary>
    Public Sub AddSelected(lst As List(Of Guid))
        For Each g As Guid In lst
            Dim bFound As Boolean = False
            ' Linear scan per ID, so the merge costs the product of the two list sizes.
            For Each s As Guid In selected
                If g = s Then
                    bFound = True
                End If
            Next
            If Not bFound Then
                selected.Add(g)
            End If
        Next
        RaiseEvent SelectionChanged(selected)
    End Sub

    ''' <summary>
    ''' Removes one matching entry per ID in lst; IDs that are not selected are ignored.
    ''' </summary>
    Public Sub RemoveSelected(lst As List(Of Guid))
        For Each g As Guid In lst
            For Each s As Guid In selected
                If g = s Then
                    selected.Remove(s)
                    ' Leaving the inner loop right after Remove is required, because the next step
                    ' of a For Each over a list it has just changed would throw an
                    ' InvalidOperationException.
                    Exit For
                End If
            Next
        Next
        RaiseEvent SelectionChanged(selected)
    End Sub

    Public Sub clearSelected()
        selected.Clear()
        RaiseEvent SelectionChanged(selected)
    End Sub

    ''' <summary>
    ''' Records a drag source only while Alt is held; the actual move happens on mouse-up.
    ''' </summary>
    Private Sub Tree_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If dragEnabled Then
            draggedGroup = hitTest(e.Location, visibleGroups, New Rectangle(0, 0, Width, Height - buttonPanelHeight))
        End If
    End Sub

    Private Sub Tree_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If dragEnabled Then
            Dim dropGroup As group = hitTest(e.Location, visibleGroups, New Rectangle(0, 0, Width, Height - buttonPanelHeight))
            ' The drop target must not be the dragged group or one of its descendants, otherwise
            ' the group would become its own ancestor and the tree would loop.
            If Not IsNothing(dropGroup) AndAlso Not IsNothing(draggedGroup) AndAlso Not isWithin(dropGroup, draggedGroup) Then
                Dim p As group = draggedGroup.getParent
                ' Detaches by reference identity, not by ID, removing only the first child slot
                ' that holds the dragged group.
                For i As Integer = 0 To p.getChildCount - 1
                    If p.getChild(i) Is draggedGroup Then
                        p.removeChild(i)
                        Exit For
                    End If
                Next
                ' Dropping onto the current parent still detaches and then re-adds the group.
                dropGroup.addChild(draggedGroup)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks up the parent chain from g: True when ancestor is g itself or any group above it,
    ''' False once the chain ends at Nothing.
    ''' </summary>
    Private Function isWithin(g As group, ancestor As group) As Boolean
        Do While Not IsNothing(g)
            If g Is ancestor Then Return True
            g = g.getParent
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Paint order matters: background first, then the group tree in the area above the button
    ''' strip, then the buttons, then the base container's own painting on top.
    ''' </summary>
    Private Sub tree_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.Clear(uiElements.PanelDim.Color)
        groupColor = groupColorA
        drawGroups(visibleGroups, e.Graphics, New Rectangle(0, 0, Width, Height - buttonPanelHeight), groupColor)
        drawButtons(e.Graphics)
        MyBase.container_Paint(sender, e)
    End Sub

    ''' <summary>
    ''' Raises ButtonPress with the type of the first button whose bounds contain the point and
    ''' returns True; overlapping buttons resolve to the earliest one in ButtonList.
    ''' </summary>
    Private Function ButtonHitTest(pt As Point) As Boolean
        For i As Integer = 0 To ButtonList.Count - 1
            Dim b As GroupButton = ButtonList(i)
            If b.bounds.Contains(pt) Then
                RaiseEvent ButtonPress(ButtonList(i).bType, selected)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Recursively paints g into parentRect as a rounded box inset by 5%, with its name as the
    ''' title and its children in a grid below. Any exception is logged and stops only the rest of
    ''' this box and its unfinished children, because each recursion level has its own Try.
    ''' </summary>
    Private Sub drawGroups(g As group, gr As Graphics, parentRect As Rectangle, br As SolidBrush)
        Try
            Dim strFormat As New StringFormat
            strFormat.Alignment = StringAlignment.Near
            Dim textMargin As Double = 0.05
            Dim titleHeight As Integer = 10
            ' Inset by 5% on each side: a parentRect of 220×120 at the origin gives a box at (11,
            ' 6) sized 198×108.
            Dim rect As Rectangle = New Rectangle(parentRect.X + parentRect.Width * textMargin, parentRect.Y + parentRect.Height * textMargin, parentRect.Width * (1 - textMargin * 2), parentRect.Height * (1 - textMargin * 2))
            Dim bActive As Boolean
            ' Hold groups get a pink fill, with nested hold groups switching between two shades;
            ' other groups swap groupColorA and groupColorB at each level.
            If g.isHold Then
                If br.Color = Color.FromArgb(220, 180, 180) Then
                    br = New SolidBrush(Color.FromArgb(200, 160, 160))
                Else
                    br = New SolidBrush(Color.FromArgb(220, 180, 180))
                End If
            Else
                If br.Color = groupColorA.Color Then
                    br = groupColorB
                Else
                    br = groupColorA
                End If
            End If
            ' A selected box gets a light blue fill, or MistyRose for a hold group, in place of
            ' its level colour.
            For i As Integer = 0 To selected.Count - 1
                If selected(i) = g.getID Then
                    bActive = True
                    Exit For
                End If
            Next
            Dim linePen As Pen
            ' Outline is thick coral when the group is not ignored and thin grey when it is.
            If Not g.isIgnored Then
                linePen = New Pen(Brushes.Coral, 4)
            Else
                linePen = New Pen(Brushes.DimGray, 2)
            End If
            If bActive Then
                If g.isHold Then
                    Using activeBrush As New SolidBrush(Color.MistyRose)
                        uiElements.addRoundedRectangle(rect, gr, activeBrush, linePen)
                    End Using
                Else
                    Using activeBrush As New SolidBrush(Color.FromArgb(150, 200, 220))
                        uiElements.addRoundedRectangle(rect, gr, activeBrush, linePen)
                    End Using
                End If
            Else
                uiElements.addRoundedRectangle(rect, gr, br, linePen)
            End If
            linePen.Dispose()

            Using titleFont As New Font("Arial", titleHeight, FontStyle.Regular, GraphicsUnit.Pixel)
                gr.DrawString(g.getName, titleFont, Brushes.Black, rect.Location, strFormat)
            End Using

            Dim childCount As Integer = g.getChildCount
            ' Cells are made square with equal area: columns = floor(width ÷ cell side), at least
            ' one, and rows = ceiling(count ÷ columns). For a 198×98 area after the title with 5
            ' children, the cell side is √(19404/5)≈62, giving 3 columns, 2 rows and lastRowItems
            ' = 3−(6−5) = 2.
            If childCount > 0 Then
                rect.Height = rect.Height - titleHeight
                Dim Area As Integer = rect.Width * rect.Height
                Dim cellSize As Size
                Dim columns As Integer
                Dim rows As Integer
                Dim width As Integer = rect.Width
                cellSize = New Size(Math.Sqrt(Area / childCount), Math.Sqrt(Area / childCount))
                columns = Math.Floor(width / cellSize.Width)
                If columns = 0 Then columns = 1
                rows = Math.Ceiling(childCount / columns)
                ' The last row is stretched across the full width, so in that example its two
                ' cells are 99 wide while the first row's three are 66.
                Dim lastRowItems = columns - (columns * rows - childCount)
                Dim cellLoc As Point = rect.Location
                ' Cells start below the title, and because rect.Height lost titleHeight, the grid
                ' still ends at the box's bottom edge.
                cellLoc.Y += titleHeight
                Dim lastCellSize As Rectangle
                Dim groupIndex As Integer = 0
                For iY As Integer = 0 To rows - 1
                    ' Only the Width and Height of lastCellSize place the cells; their positions
                    ' come from cellLoc and the row and column indices.
                    If iY = rows - 1 Then
                        lastCellSize = New Rectangle(rect.Location, New Size(rect.Width / lastRowItems, rect.Height / rows))
                    Else
                        If iY = 0 Then
                            Dim firstRowCorrectedLoc As New Point(rect.X, rect.Y + titleHeight)
                            lastCellSize = New Rectangle(firstRowCorrectedLoc, New Size(rect.Width / columns, rect.Height / rows))
                        Else
                            lastCellSize = New Rectangle(rect.Location, New Size(rect.Width / columns, rect.Height / rows))
                        End If
                    End If
                    For iX As Integer = 0 To columns - 1
                        Dim subRect As New Rectangle(cellLoc.X + lastCellSize.Width * iX, cellLoc.Y + lastCellSize.Height * iY, lastCellSize.Width, lastCellSize.Height)
                        ' Once every child has a cell, the remaining slots of the final row are
                        ' skipped.
                        If groupIndex < childCount Then
                            ' A child with children or without a profile is drawn as a box; only a
                            ' profiled group with no children becomes a beam circle.
                            If g.getChild(groupIndex).getChildCount > 0 Or g.getChild(groupIndex).getProfile Is Nothing Then
                                drawGroups(g.getChild(groupIndex), gr, subRect, br)
                            Else

                                Dim CGroup As group = g.getChild(groupIndex)
                                ' Intensity divided by 65535 scales each colour channel; a result
                                ' outside 0–255 makes Color.FromArgb throw, which the Try logs.
                                Dim intensity As Double = CGroup.getIntensity / 65535
                                Dim groupColor As Color = CGroup.getColor
                                Dim barBrush As New SolidBrush(Color.FromArgb(intensity * groupColor.R, intensity * groupColor.G, intensity * groupColor.B))
                                Dim cellMargin As Integer = 10
                                Dim outerBeam As Rectangle
                                ' outerBeam is a square fitted to the cell's shorter side, scaled
                                ' to 90% and shrunk by cellMargin. A 66×49 cell gives a side of
                                ' 49×0.9−10 ≈ 34, centred across the cell and placed 5% of its
                                ' height from the top.
                                If subRect.Width > subRect.Height Then
                                    outerBeam.Width = subRect.Height * (1 - textMargin * 2) - cellMargin
                                    outerBeam.Height = subRect.Height * (1 - textMargin * 2) - cellMargin
                                    outerBeam.X = subRect.X + (subRect.Width / 2 - outerBeam.Height / 2)
                                    outerBeam.Y = subRect.Y + subRect.Height * textMargin
                                Else
                                    outerBeam.Width = subRect.Width * (1 - textMargin * 2) - cellMargin
                                    outerBeam.Height = subRect.Width * (1 - textMargin * 2) - cellMargin
                                    outerBeam.X = subRect.X + (subRect.Width / 2 - outerBeam.Height / 2)
                                    outerBeam.Y = subRect.Y + (subRect.Height / 2 - outerBeam.Height / 2)
                                End If

                                bActive = False
                                For i As Integer = 0 To selected.Count - 1
                                    If selected(i) = CGroup.getID Then
                                        bActive = True
                                        Exit For
                                    End If
                                Next
                                ' Layering from the bottom up: colour ring, intensity fill inset
                                ' by 2 px, pink hold ring, black outline, coral ring when not
                                ' ignored, then the selection ring.
                                Using ringBrush As New SolidBrush(groupColor)
                                    gr.FillEllipse(ringBrush, outerBeam)
                                End Using
                                gr.FillEllipse(barBrush, New Rectangle(outerBeam.X + 2, outerBeam.Y + 2, outerBeam.Width - 4, outerBeam.Height - 4))
                                If CGroup.isHold Then
                                    Using holdPen As New Pen(Color.Pink, 3)
                                        gr.DrawEllipse(holdPen, New Rectangle(outerBeam.X - 1, outerBeam.Y - 1, outerBeam.Width + 2, outerBeam.Height + 2))
                                    End Using
                                End If
                                gr.DrawEllipse(Pens.Black, outerBeam)
                                If Not CGroup.isIgnored Then
                                    Dim ignPen As New Pen(Brushes.Coral, 4)
                                    gr.DrawEllipse(ignPen, New Rectangle(outerBeam.X - 2, outerBeam.Y - 2, outerBeam.Width + 4, outerBeam.Height + 4))
                                    ignPen.Dispose()
                                End If
                                If bActive Then
                                    If CGroup.isHold Then
                                        Using selPen As New Pen(Color.Crimson, 3)
                                            gr.DrawEllipse(selPen, New Rectangle(outerBeam.X - 1, outerBeam.Y - 1, outerBeam.Width + 2, outerBeam.Height + 2))
                                        End Using
                                    Else
                                        Using selPen As New Pen(Brushes.LightBlue, 2)
                                            gr.DrawEllipse(selPen, New Rectangle(outerBeam.X - 2, outerBeam.Y - 2, outerBeam.Width + 4, outerBeam.Height + 4))
                                        End Using
                                    End If
                                End If

                                ' angle runs from 0.5 at beam 0 to 0.75 at beam 65535 and sets the
                                ' inner beam's size as a fraction of outerBeam.
                                Dim angle As Double = 0.5 + CGroup.getBeam / 65535 / 4
                                ' Pan and tilt slide the inner ellipse from the left or top edge
                                ' across the space left over. With side 34 and angle 0.5, the
                                ' inner side is 17, and pan 65535 puts its right edge on the outer
                                ' right edge.
                                Dim pt As New Point(CGroup.getPan * (outerBeam.Width / 65535 * (1 - angle)), CGroup.getTilt * (outerBeam.Height / 65535 * (1 - angle)))
                                Dim beamSize As New Rectangle(outerBeam.X + pt.X, outerBeam.Y + pt.Y, outerBeam.Width * angle, outerBeam.Height * angle)
                                Dim focus As Double = CGroup.getFocus / 65535
                                ' focus grows the inner ellipse by focusOffset on each side and,
                                ' through beamOffset, moves its centre toward the outer centre; at
                                ' focus 1 the dashed ellipse matches outerBeam exactly.
                                Dim focusOffset As Integer = (outerBeam.Width - beamSize.Width) * (focus / 2)
                                Dim outerCenter As New Point(outerBeam.X + outerBeam.Width / 2, outerBeam.Y + outerBeam.Height / 2)
                                Dim innerCenter As New Point(beamSize.X + beamSize.Width / 2, beamSize.Y + beamSize.Height / 2)
                                Dim beamOffset As New Point((outerCenter.X - innerCenter.X) * focus, (outerCenter.Y - innerCenter.Y) * focus)
                                Dim focusBeam As New Rectangle(beamSize.X - focusOffset + beamOffset.X, beamSize.Y - focusOffset + beamOffset.Y, beamSize.Width + focusOffset * 2, beamSize.Height + focusOffset * 2)
                                Dim dashPen As New Pen(Brushes.Black, 1)
                                dashPen.DashStyle = Drawing2D.DashStyle.Dash
                                gr.DrawEllipse(Pens.Black, beamSize)
                                ' The dashed focus ring is drawn only when it is larger than the
                                ' beam.
                                If focusOffset > 0 Then gr.DrawEllipse(dashPen, focusBeam)
                                gr.FillEllipse(barBrush, beamSize)
                                gr.DrawEllipse(Pens.Black, beamSize)
                                dashPen.Dispose()
                                barBrush.Dispose()
                                ' strFormat switches to centred, bottom-aligned, unwrapped text
                                ' for leaf labels; the box title was already drawn with the
                                ' left-aligned setting.
                                strFormat.Alignment = StringAlignment.Center
                                strFormat.LineAlignment = StringAlignment.Far
                                strFormat.FormatFlags = StringFormatFlags.NoWrap
                                Using labelFont As New Font("Arial", cellMargin, FontStyle.Regular, GraphicsUnit.Pixel)
                                    ' The label sits centred at the bottom of the whole cell, not
                                    ' of the circle.
                                    gr.DrawString(CGroup.getName, labelFont, Brushes.Black, subRect, strFormat)
                                End Using
                            End If
                            groupIndex += 1
                        End If
                    Next
                Next
            End If
            ' Only a hold group owns a brush made here; other levels reuse the groupColorA and
            ' groupColorB fields, which later paints still need.
            If g.isHold Then br.Dispose()
            strFormat.Dispose()
        Catch ex As Exception
            log.logError(ex.Message, ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the layout of drawGroups and returns the first group under hit, trying children
    ''' before the group itself; Nothing means the point is outside this group.
    ''' </summary>
    Private Function hitTest(hit As Point, g As group, parentRect As Rectangle) As group
        Dim strFormat As New StringFormat
        strFormat.Alignment = StringAlignment.Near
        Dim textMargin As Double = 0.05
        Dim titleHeight As Integer = 10
        Dim rect As Rectangle = New Rectangle(parentRect.X + parentRect.Width * textMargin, parentRect.Y + parentRect.Height * textMargin, parentRect.Width * (1 - textMargin * 2), parentRect.Height * (1 - textMargin * 2))
        Dim childCount As Integer = g.getChildCount
        ' The title height is taken off whether or not there are children, so the final
        ' containment test uses a box shortened by titleHeight at the bottom.
        rect.Height = rect.Height - titleHeight
        If childCount > 0 Then
            Dim Area As Integer = rect.Width * rect.Height
            Dim cellSize As Size
            Dim columns As Integer
            Dim rows As Integer
            Dim width As Integer = rect.Width
            ' Same grid arithmetic as drawGroups; the two must change together or clicks will land
            ' on the wrong groups.
            cellSize = New Size(Math.Sqrt(Area / childCount), Math.Sqrt(Area / childCount))
            columns = Math.Floor(width / cellSize.Width)
            If columns = 0 Then columns = 1
            rows = Math.Ceiling(childCount / columns)
            Dim lastRowItems = columns - (columns * rows - childCount)
            Dim cellLoc As Point = rect.Location
            cellLoc.Y += titleHeight
            Dim lastCellSize As Rectangle
            Dim groupIndex = 0
            For iY As Integer = 0 To rows - 1
                If iY = rows - 1 Then
                    lastCellSize = New Rectangle(rect.Location, New Size(rect.Width / lastRowItems, rect.Height / rows))
                Else
                    If iY = 0 Then
                        Dim firstRowCorrectedLoc As New Point(rect.X, rect.Y + titleHeight)
                        lastCellSize = New Rectangle(firstRowCorrectedLoc, New Size(rect.Width / columns, rect.Height / rows))
                    Else
                        lastCellSize = New Rectangle(rect.Location, New Size(rect.Width / columns, rect.Height / rows))
                    End If
                End If
                For iX As Integer = 0 To columns - 1
                    Dim subRect As New Rectangle(cellLoc.X + lastCellSize.Width * iX, cellLoc.Y + lastCellSize.Height * iY, lastCellSize.Width, lastCellSize.Height)
                    If groupIndex < childCount Then
                        If g.getChild(groupIndex).getChildCount > 0 Or g.getChild(groupIndex).getProfile Is Nothing Then
                            ' A Nothing result means the point is outside that child, so the
                            ' search moves on to the next cell.
                            Dim grp As group = hitTest(hit, g.getChild(groupIndex), subRect)
                            If Not IsNothing(grp) Then
                                Return grp
                            End If
                        Else

                            Dim CGroup As group = g.getChild(groupIndex)
                            Dim intensity As Integer = CGroup.getIntensity
                            Dim barBrush As New SolidBrush(Color.FromArgb(toInt8(intensity), toInt8(intensity), toInt8(intensity)))
                            Dim cellMargin As Integer = 10
                            Dim outerBeam As Rectangle
                            If subRect.Width > subRect.Height Then
                                outerBeam.Width = subRect.Height * (1 - textMargin * 2) - cellMargin
                                outerBeam.Height = subRect.Height * (1 - textMargin * 2) - cellMargin
                                outerBeam.X = subRect.X + (subRect.Width / 2 - outerBeam.Height / 2)
                                outerBeam.Y = subRect.Y + subRect.Height * textMargin
                            Else
                                outerBeam.Width = subRect.Width * (1 - textMargin * 2) - cellMargin
                                outerBeam.Height = subRect.Width * (1 - textMargin * 2) - cellMargin
                                outerBeam.X = subRect.X + (subRect.Width / 2 - outerBeam.Height / 2)
                                outerBeam.Y = subRect.Y + (subRect.Height / 2 - outerBeam.Height / 2)
                            End If

                            ' Rectangle.Contains tests the square, so the corners outside the
                            ' drawn circle still count as a hit on that group.
                            If outerBeam.Contains(hit) Then
                                Return CGroup
                            End If

                        End If
                        groupIndex += 1
                    End If
                Next
            Next
        End If
        ' Reached when no child claimed the point, so a click on the title or in a gap between
        ' cells returns g itself.
        If rect.Contains(hit) Then
            Return g
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Layout is proportional to Width and Height, so any resize needs a full repaint.
    ''' </summary>
    Private Sub Tree_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        Invalidate()
    End Sub

    Private Sub Tree_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged

    End Sub

End Class
