' Shows one horizontal fader for each attribute of the selected groups' profiles, filtered by up
' to three category buttons (Shape, Image, System) drawn across the top. Clicking a button changes
' the category list and rebuilds the faders by walking each group down to the groups that carry a
' profile. Paint reads the last selected group's output values into the faders and applies the
' scroll offset, and fader moves are raised as secondaryAttributeChanged with a 0–65535 value.
' Home and R keys reset or release either the fader under the mouse or every fader.
Imports Microsoft.VisualBasic.FileIO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class SecondaryAttributesPanel
    Inherits Container
    ''' <summary>
    ''' One entry per fader row, in display order; indexes here match isHit and draggingFader.
    ''' </summary>
    Private faders As New List(Of attribute)
    ''' <summary>
    ''' Parallel to faders; MouseUp clears every flag.
    ''' </summary>
    Private isHit As New List(Of Boolean)
    Private Beam As Boolean = True
    Private Pattern As Boolean = False
    Private System As Boolean = False
    ''' <summary>
    ''' Categories whose faders are shown; hitTest keeps them sorted, and their order sets the order
    ''' of the fader rows.
    ''' </summary>
    Private categories As New List(Of AttributeRegistry.AttributeCategory)
    Private valueColor As Color = Color.FromArgb(150, 220, 255)
    Private bPattern, bFocus, bBeam, bShutter As Boolean
    Private groups As List(Of Group)
    Private patternRect As New Rectangle
    Private beamRect As New Rectangle
    Private systemRect As New Rectangle
    Private bControl As Boolean
    Private finePoint As Point
    ''' <summary>
    ''' A value type, so each faders.Add stores a copy of the working variable in addFaders.
    ''' </summary>
    Private Structure attribute
        Dim bounds As Rectangle
        Dim name As String
        Dim type As Integer
        Dim fader As FaderControl
    End Structure
    ''' <summary>
    ''' Fraction of the panel width left empty on each side of a fader.
    ''' </summary>
    Private drawPadding As Double = 0.1
    Private bindingPath As BindingPath = New BindingPath("Secondary Attributes Panel")
    ''' <summary>
    ''' Index of the fader last changed by the user, or -1 after a mouse release.
    ''' </summary>
    Private draggingFader As Integer = -1

    Public Event secondaryAttributeChanged(ByVal AttrType As Integer, ByVal value As Integer)
    Public Event releaseAttribute(ByVal attr As Integer)

    ''' <summary>
    ''' Starts with only the Shape category selected and keeps the caller's group list, which later
    ''' rebuilds read again.
    ''' </summary>
    Sub New(ByVal selectedGroups As List(Of Group))
        MyBase.New()
        InitializeComponent()
        categories.Add(AttributeRegistry.AttributeCategory.Shape)
        groups = selectedGroups
        Dim profiles As New List(Of Integer)
        ' Gathers the distinct type numbers across all groups, so isHit starts with one flag per
        ' distinct type until addFaders resizes it to the fader count.
        For pNum As Integer = 0 To groups.Count - 1 'Each Profile
            Dim gProfiles As List(Of Integer) = groups.Item(pNum).getTypeList
            For a As Integer = 0 To gProfiles.Count - 1
                If profiles.Contains(gProfiles.Item(a)) = False Then
                    profiles.Add(gProfiles.Item(a))
                End If
            Next
        Next
        For pNum As Integer = 0 To profiles.Count - 1
            isHit.Add(False)
        Next

        ignoreAutoRedraw = True
        ContainerType = PanelTypes.SecondaryAttributes
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    ''' <summary>
    ''' Rebuilds from the group list held since construction, not from the argument.
    ''' </summary>
    Sub selectionChanged(ByVal selected As List(Of Group))
        buildFaders()
        Invalidate()
    End Sub

    Private Sub secondaryAttributes_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Home sends 0 to the fader under the mouse or flagged in isHit; if there is none, every
        ' shown fader gets 0.
        If e.KeyCode = Keys.Home Then
            Dim ret As Boolean = False
            For a As Integer = 0 To faders.Count - 1
                Dim f As attribute = faders.Item(a)
                Dim r As Rectangle = faders.Item(a).bounds
                ' Bounds are stored unscrolled, so the scroll position is subtracted before
                ' testing against the client-space mouse point.
                r.Y -= vScrollBar.scrollPos
                Dim p As Point = PointToClient(MousePosition)
                If r.Contains(p) Or (isHit.Item(a) = True) Then
                    RaiseEvent secondaryAttributeChanged(f.type, 0)
                    ret = True
                    Exit For
                End If
            Next
            If ret = False Then
                For a As Integer = 0 To faders.Count - 1
                    Dim f As attribute = faders.Item(a)
                    RaiseEvent secondaryAttributeChanged(f.type, 0)
                Next
            End If
            Invalidate()
        ElseIf e.KeyCode = Keys.R Then
            Dim ret As Boolean = False
            For a As Integer = 0 To faders.Count - 1
                Dim f As attribute = faders.Item(a)
                Dim r As Rectangle = faders.Item(a).bounds
                r.Y -= vScrollBar.scrollPos
                Dim p As Point = PointToClient(MousePosition)
                If r.Contains(p) Or (isHit.Item(a) = True) Then
                    RaiseEvent releaseAttribute(f.type)
                    ret = True
                    Exit For
                End If
            Next
            If ret = False Then
                For a As Integer = 0 To faders.Count - 1
                    RaiseEvent releaseAttribute(faders.Item(a).type)
                Next
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub secondaryAttributes_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Ctrl or Shift turns a category click into a toggle that adds to the selection instead of
        ' replacing it.
        bControl = My.Computer.Keyboard.CtrlKeyDown Or My.Computer.Keyboard.ShiftKeyDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If bControl = True Then
                finePoint = e.Location
            End If
            hitTest(e.Location)
            Invalidate()
        End If
    End Sub

    Private Sub secondaryAttributes_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If beamRect.Contains(e.Location) Then
            setToolTip("Attributes dealing with beam shape.", e.Location, False)
        ElseIf patternRect.Contains(e.Location) Then
            setToolTip("Attributes dealing with the projected image.", e.Location, False)
        ElseIf systemRect.Contains(e.Location) Then
            setToolTip("Attributes dealing with how the fixture operates.", e.Location, False)
        End If
        ' Only Ctrl is read here, while MouseDown also accepts Shift.
        bControl = My.Computer.Keyboard.CtrlKeyDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Invalidate()
        End If
    End Sub

    Private Sub secondaryAttributes_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        For a As Integer = 0 To isHit.Count - 1
            isHit.Item(a) = False
        Next
        draggingFader = -1
    End Sub

    Private Sub secondaryAttributes_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.Clear(uiElements.PanelLight.Color)
            ' The background box starts below the 38-pixel button strip and runs past the right
            ' and bottom edges.
            uiElements.addRoundedRectangle(New Rectangle(10, 38, Width + 10, Height), _
                                           e.Graphics, uiElements.PanelDim, Pens.Transparent)
            If groups.Count > 0 Then
                ' Fader values and highlights come only from the last group in the list.
                Dim overrideData As AttributeList = groups.Item(groups.Count - 1).getOverrideData
                For a As Integer = 0 To faders.Count - 1
                    faders.Item(a).fader.Highlight = overrideData.getAttribute(faders.Item(a).type).track
                    groups.Item(groups.Count - 1).getSingleAttribute(faders.Item(a).type)
                    ' Output values are 16-bit, so dividing by 65535 maps them to 0–1; 32768
                    ' becomes about 0.5. The silent setter updates the fader without going through
                    ' valueChanged.
                    faders.Item(a).fader.setValueSilently(groups.Item(groups.Count - 1).getOutputValue(faders.Item(a).type) / 65535)
                    ' The scroll bar is needed only when the last row's bottom lies below the
                    ' panel; otherwise the offset returns to 0.
                    If faders.Item(faders.Count - 1).bounds.Bottom > Height Then
                        vScrollBar.enabled = True
                        vScrollBar.Max = faders.Item(faders.Count - 1).bounds.Bottom
                    Else
                        vScrollBar.enabled = False
                        vScrollBar.scrollPos = 0
                    End If
                    Dim r As Rectangle = faders.Item(a).bounds
                    r.Y -= vScrollBar.scrollPos
                    faders.Item(a).fader.Bounds = r
                    faders.Item(a).fader.draw(e.Graphics)
                Next
            End If
            ' Drawn after the faders, so the filled header strip covers any row scrolled under the
            ' top 38 pixels.
            buildButtons(e.Graphics)
            MyBase.container_Paint(sender, e)
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub buildFaders()
        Try
            ' Both lists are emptied together, so old faders leave the container's control list
            ' before new ones are added.
            faders.Clear()
            uiControls.Clear()
            For g As Integer = 0 To groups.Count - 1
                If Not IsNothing(groups.Item(g)) Then
                    getProfiles(groups.Item(g))
                End If
            Next
            If faders.Count > 0 Then
                For a As Integer = 0 To faders.Count - 1
                    faders.Item(a).fader.BackgroundBrush = uiElements.PanelLight
                    Dim r As Rectangle = faders.Item(a).bounds
                    r.Y -= vScrollBar.scrollPos
                    ' Applies the current scroll offset once, so the first paint shows the faders
                    ' in place.
                    faders.Item(a).fader.Bounds = r
                Next
            End If
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub buildButtons(ByVal gr As Graphics)
        Dim mar As Integer = 4
        Dim bm As Integer = 20
        ' Three equal buttons across the width less 30 pixels, each reduced by 8; at a width of
        ' 330 each is 92 wide, placed at x 15, 119 and 219.
        Dim w As Integer = Math.Round((Width - 30) / 3) - (mar * 2)
        gr.FillRectangle(uiElements.PanelLight, New Rectangle(0, 0, Width, 38))

        beamRect = New Rectangle(15, (mar * 2), w, bm)
        patternRect = New Rectangle((w * 1) + (mar * 3) + 15, (mar * 2), w, bm)
        systemRect = New Rectangle((w * 2) + 15 + (mar * 5), (mar * 2), w, bm)
        For a As Integer = 0 To categories.Count - 1
            Select Case categories.Item(a)
                Case AttributeRegistry.AttributeCategory.Shape
                    ' Each selected category gets a box 3 pixels larger on every side behind its
                    ' button to mark the selection.
                    uiElements.addRoundedRectangle(New Rectangle(beamRect.X - 3, beamRect.Y - 3, beamRect.Width + 6, beamRect.Height + 6), _
                                                   gr, uiElements.ControlSelect, Pens.Transparent)
                Case AttributeRegistry.AttributeCategory.Image
                    uiElements.addRoundedRectangle(New Rectangle(patternRect.X - 3, patternRect.Y - 3, patternRect.Width + 6, patternRect.Height + 6), _
                                                   gr, uiElements.ControlSelect, Pens.Transparent)
                Case AttributeRegistry.AttributeCategory.System
                    uiElements.addRoundedRectangle(New Rectangle(systemRect.X - 3, systemRect.Y - 3, systemRect.Width + 6, systemRect.Height + 6), _
                                                   gr, uiElements.ControlSelect, Pens.Transparent)
            End Select
        Next
        uiElements.addButton("Shape", beamRect, gr, False)
        uiElements.addButton("Image", patternRect, gr, False)
        uiElements.addButton("System", systemRect, gr, False)
    End Sub

    ''' <summary>
    ''' Depth-first: a group with a profile adds faders and its children are not visited; a group
    ''' without one is searched through its children.
    ''' </summary>
    Private Sub getProfiles(ByVal g As Group)
        Dim p As Profile = g.getProfile
        If IsNothing(p) Then
            Dim c As Integer = g.getChildCount
            If c > 0 Then
                For a As Integer = 0 To c - 1
                    getProfiles(g.getChild(a))
                Next
            End If
        Else
            addFaders(g, p)
        End If
    End Sub

    Private Sub addFaders(ByVal g As Group, ByVal prf As Profile)
        Dim mar As Integer = 2
        Dim top As Integer = 44
        Dim rowHeight As Integer = 20
        ' Faders take the middle 80% of the width; at a width of 300 each is 240 wide starting at
        ' x 30.
        Dim w As Integer = Math.Round(Width * (1 - (drawPadding * 2)))
        Dim p As attribute
        Dim a As EffectAttributes = prf.getAttributeData
        Dim overrideData As AttributeList = g.getOverrideData
        For Each cat As AttributeRegistry.AttributeCategory In categories
            For c As Integer = 0 To a.getAttributeCount - 1
                If AttributeRegistry.getCategory(a.getAttributeByIndex(c).type) = cat Then
                    ' Rows step by 22 pixels from y 44 and are placed by the current fader count,
                    ' so the third fader sits at y 88.
                    p.bounds = New Rectangle(Width * drawPadding, top + (faders.Count * (rowHeight + mar)), w, rowHeight)
                    p.name = AttributeRegistry.getName(a.getAttributeByIndex(c).type)
                    ' The binding path uses the attribute's index within this profile, so faders
                    ' from different profiles can share a path.
                    p.fader = New FaderControl(Me, bindingPath.Append("Fader " & c))

                    AddHandler p.fader.ValueChanged, AddressOf valueChanged
                    p.fader.Bounds = p.bounds
                    p.fader.Name = p.name
                    p.fader.tooltip = p.name & " attribute."
                    p.type = a.getAttributeByIndex(c).type
                    Dim replace As Boolean = False
                    ' Rows are merged by attribute name across profiles: when the name already
                    ' exists the earlier entry is kept and the new fader is not added to faders or
                    ' uiControls.
                    For pre As Integer = 0 To faders.Count - 1
                        If p.name = faders.Item(pre).name Then
                            faders.Item(pre) = faders.Item(pre)
                            replace = True
                        End If
                    Next
                    If replace = False Then
                        uiControls.Add(p.fader)
                        faders.Add(p)
                    End If
                End If
            Next
        Next
        ' Resized to the fader count after every profile, keeping it parallel with faders.
        isHit.Clear()
        For i As Integer = 0 To faders.Count - 1
            isHit.Add(False)
        Next
    End Sub

    Private Sub valueChanged(ByVal sender As Object, ByVal value As Double)
        For a As Integer = 0 To faders.Count - 1
            ' Matches the raising fader by reference and scales its 0–1 value back to 0–65535; 0.5
            ' gives 32767.5, which rounds to 32768 as it passes into the Integer parameter.
            If faders.Item(a).fader Is sender Then
                draggingFader = a
                RaiseEvent secondaryAttributeChanged(faders.Item(a).type, value * 65535)
                Invalidate()
            End If
        Next
    End Sub

    Private Function intToPercent(ByVal value As Integer) As Double
        ' Maps a 16-bit value to 0–1, the same scale Paint uses for fader values.
        Return value / 65535
    End Function

    Private Sub hitTest(ByVal pt As Point)
        If beamRect.Contains(pt) Then
            ' A plain click clears the selection first, so clicking the only selected category
            ' leaves it selected; with the modifier a click toggles, and the selection can become
            ' empty.
            If bControl = False Then
                categories.Clear()
            End If
            If categories.Contains(AttributeRegistry.AttributeCategory.Shape) Then
                categories.Remove(AttributeRegistry.AttributeCategory.Shape)
            Else
                categories.Add(AttributeRegistry.AttributeCategory.Shape)
            End If
            buildFaders()
        ElseIf patternRect.Contains(pt) Then
            If bControl = False Then
                categories.Clear()
            End If
            If categories.Contains(AttributeRegistry.AttributeCategory.Image) Then
                categories.Remove(AttributeRegistry.AttributeCategory.Image)
            Else
                categories.Add(AttributeRegistry.AttributeCategory.Image)
            End If
            buildFaders()
        ElseIf systemRect.Contains(pt) Then
            If bControl = False Then
                categories.Clear()
            End If
            If categories.Contains(AttributeRegistry.AttributeCategory.System) Then
                categories.Remove(AttributeRegistry.AttributeCategory.System)
            Else
                categories.Add(AttributeRegistry.AttributeCategory.System)
            End If
            buildFaders()
        End If
        ' The sort runs after buildFaders, so the rebuild just done uses the list in click order,
        ' and later rebuilds use enum order.
        categories.Sort()
    End Sub

    ''' <summary>
    ''' Fader widths and positions depend on Width, so a resize rebuilds them.
    ''' </summary>
    Private Sub secondaryAttributes_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        buildFaders()
        Invalidate()
    End Sub
End Class
