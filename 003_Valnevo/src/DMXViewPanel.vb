''' <summary>
''' Draws the DMX values of one universe as a grid of numbered channel cells, with a row of universe
''' buttons in the header. Paint reads the values from the Output and stores the cell and button
''' rectangles, and the mouse handlers then hit-test against the rectangles from the last paint.
''' Groups passed to SetSelected are turned into per-channel highlight flags, which are rebuilt
''' whenever the universe changes. A left press on a cell runs a channel check until release, and a
''' right press records the channel and opens a menu to select its fixture or send a command.
''' </summary>
Public Class DMXViewPanel
    Inherits Container
    Dim dmx As Output
    Dim headerHeight As Integer = 35
    ''' <summary>
    ''' One flag per channel of the selected universe (indices 0 to 511), true where the channel
    ''' belongs to a selected group or one of its children.
    ''' </summary>
    Dim channelSelect(511) As Boolean
    Dim selected As List(Of Group)    'A list of selected groups.
    Dim showManager As ShowData
    ''' <summary>
    ''' Filled during paint; entries past the end of the universe data stay as empty rectangles,
    ''' which never contain a point.
    ''' </summary>
    Dim channelBounds(511) As Rectangle
    Dim channelContext As New ContextMenu
    ''' <summary>
    ''' Rebuilt on every paint by buildButtons; the list index is the universe number.
    ''' </summary>
    Dim buttonBounds As New List(Of Rectangle)
    Dim selectedUniverse As Integer = 0
    ''' <summary>
    ''' Channel pressed with the left button, or -1 when no check is active, so MouseUp knows what
    ''' to release.
    ''' </summary>
    Dim channelCheck As Integer = -1
    ''' <summary>
    ''' Kept in step with panelMenu's Popup and Collapse events; while it is true, presses on
    ''' channel cells are ignored.
    ''' </summary>
    Dim MenuVisible As Boolean = False
    Public Event SelectGroup()
    ''' <summary>
    ''' Zero-based channel under the last right press, read later by SelectFixture_Click.
    ''' </summary>
    Dim clickedChannel As Integer = -1

    Public Sub New(ByVal out As Output, ByVal sm As ShowData, ByVal selectedGroups As List(Of Group))
        ' This call is required by the designer.
        InitializeComponent()
        showManager = sm
        dmx = out
        ' Runs before the first paint, so the highlight flags are ready when the grid is first
        ' drawn.
        SetSelected(selectedGroups)
        ContainerType = PanelTypes.DMXView
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        channelContext.MenuItems.Add("Select Fixture")
        channelContext.MenuItems.Add("Command")
        ContextMenu = channelContext
        ' Handlers are attached by menu index, so they depend on the order of the two Add calls
        ' above.
        AddHandler channelContext.MenuItems(0).Click, AddressOf SelectFixture_Click
        AddHandler channelContext.MenuItems(1).Click, AddressOf Command_Click
        AddHandler panelMenu.Popup, AddressOf menuShown
        AddHandler panelMenu.Collapse, AddressOf menuHidden

    End Sub

    Private Sub Command_Click(ByVal sender As System.Object, ByVal e As EventArgs)

        Dim tempDialog As New TextDialog("")
        ' The entered text reaches the output only when the dialog returns OK; cancelling sends
        ' nothing.
        If tempDialog.ShowDialog = DialogResult.OK Then
            dmx.ExecuteCommand(tempDialog.Value, 1)
        End If

    End Sub

    Private Sub SelectFixture_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        ' Uses the universe and channel captured at the right press, not the current pointer
        ' position.
        Dim temp As Group = showManager.groups.findFixtureByDMX(selectedUniverse, clickedChannel)
        If Not IsNothing(temp) Then
            showManager.selectedGroups.Add(temp)
        Else
            MsgBox("There is no fixture patched to this channel.")
        End If
        ' Raised whether or not a fixture was found.
        RaiseEvent SelectGroup()
    End Sub

    Private Sub menuShown(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MenuVisible = True
    End Sub

    Private Sub menuHidden(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MenuVisible = False
    End Sub

    Public Sub SetSelected(ByVal selectedGroups As List(Of Group))
        ' Only the list reference is kept, so a later universe switch can rebuild the flags from
        ' the same groups.
        selected = selectedGroups

        For I = 0 To channelSelect.Length - 1
            ' Clearing first means channels from groups that are no longer selected stop being
            ' highlighted.
            channelSelect(I) = False   'Sets everything to false to prevent ghosting
        Next

        For Each g In selectedGroups
            populateSelection(g)
        Next
    End Sub

    ''' <summary>
    ''' For a patched profile, marks channelCount consecutive channels from each address in the
    ''' selected universe. For example, address 10 with 4 channels sets flags 10 to 13. Children are
    ''' visited even when the group's own profile is missing or unpatched.
    ''' </summary>
    Private Sub populateSelection(ByVal g As Group)
        If Not IsNothing(g) Then    'Potential Error
            Dim p As Profile = g.getProfile()

            If Not IsNothing(p) Then
                If p.isPatched Then
                    Dim channelCount As Integer = p.channelCount
                    For Each i In p.getAddressList()
                        Dim channel As Integer = i.Address

                        If i.Universe = selectedUniverse Then
                            For j = channel To channel + channelCount - 1
                                channelSelect(j) = True
                            Next
                        End If

                    Next
                End If
            End If

            For I = 0 To g.getChildCount - 1
                populateSelection(g.getChild(I))
            Next
        End If
    End Sub

    Private Sub dmxView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            For i = 0 To buttonBounds.Count - 1
                ' Switching universe rebuilds the highlights for that universe. The channel loop
                ' below still runs for the same press.
                If buttonBounds(i).Contains(e.Location) Then
                    selectedUniverse = i
                    SetSelected(selected)
                    Me.Invalidate()
                End If
            Next
        End If
        For I = 0 To channelBounds.Length - 1
            If Not MenuVisible Then
                If channelBounds(I).Contains(e.Location) Then
                    ' A left press turns the channel check on; MouseUp turns it off for the
                    ' pressed channel and for the channel under the pointer at release.
                    If e.Button = Windows.Forms.MouseButtons.Left Then
                        ' Returning here handles only the first matching cell.
                        dmx.ChannelCheck(I, selectedUniverse, True)
                        channelCheck = I
                        Return
                    Else
                        clickedChannel = I
                        channelContext.Show(Me, e.Location)
                        Return
                    End If
                End If
            End If
        Next
    End Sub


    Private Sub dmxView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim buttonIndex As Integer = 0
        For Each i In buttonBounds
            ' The counter is incremented before the test, so the first button reads as universe 1.
            buttonIndex += 1
            If i.Contains(e.Location) Then
                setToolTip("View DMX values for universe " & buttonIndex & ".", e.Location, False)
            End If
        Next

        ' Anything below the header band gets the channel tooltip.
        If e.Y > headerHeight Then
            setToolTip("Current DMX values, click to perform channel check.", e.Location, False)
        End If

    End Sub
    Private Sub dmxView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' Releases the pressed channel even if the pointer has moved off it.
        If channelCheck >= 0 Then
            dmx.ChannelCheck(channelCheck, selectedUniverse, False)
            channelCheck = -1
        End If
        ' Also releases whatever cell is under the pointer at release.
        For I = 0 To channelBounds.Length - 1
            If channelBounds(I).Contains(e.Location) Then
                dmx.ChannelCheck(I, selectedUniverse, False)
            End If
        Next
    End Sub

    Private Sub dmxView_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Try
            startPaintTimer()
            If showManager.settings.simplifyInterface Then
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
                e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            Else
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.Default
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
            End If

            ' When there is no data for this universe, no cells are laid out and the scroll bar is
            ' left unchanged.
            Dim data() As Byte = dmx.getDMX(selectedUniverse)
            Dim buttonSizeX As Integer = 25
            Dim buttonSizeY As Integer = 25
            Dim padding As Integer = 5
            ' CInt rounds, so a width of 540 gives 515 / 25 = 20.6, which becomes 21 columns.
            Dim columns As Integer = CInt((Me.Width - 25) / buttonSizeX)
            Dim colCount As Integer = 0
            Dim rowCount As Integer = 0
            Dim alignText As New StringFormat
            Dim numeral As New StringFormat
            alignText.Alignment = StringAlignment.Center
            numeral.Alignment = StringAlignment.Center
            alignText.LineAlignment = StringAlignment.Near
            numeral.LineAlignment = StringAlignment.Far

            e.Graphics.Clear(uiElements.PanelDim.Color())
            e.Graphics.FillRectangle(uiElements.PanelLight, New Rectangle(0, -vScrollBar.scrollPos, Me.Width, headerHeight))
            buildButtons(e.Graphics)

            'Draw buttons for selecting which universe is being displayed, same style as the first button so far, but small labels automatically determine their sizes and spacing and can either increment by number of added outputs.

            If Not IsNothing(data) Then
                For I = 0 To data.Length - 1
                    If colCount >= columns Then
                        colCount = 0
                        rowCount = rowCount + 1
                    End If
                    ' Cells are 25 px squares with 5 px extra space between rows. For row 2,
                    ' column 3 and no scroll, this gives x = 80 and y = 50 + 35 + 10 + 5 = 100.
                    channelBounds(I) = New Rectangle(colCount * buttonSizeX + 5, rowCount * buttonSizeY + headerHeight + padding * rowCount - vScrollBar.scrollPos + 5, buttonSizeX, buttonSizeY)
                    ' Bounds are stored for every cell, but only cells touching the client area
                    ' are drawn.
                    If Me.ClientRectangle.Contains(channelBounds(I)) Or Me.ClientRectangle.IntersectsWith(channelBounds(I)) Then
                        Dim main As SolidBrush
                        Dim font As SolidBrush
                        Dim checking As Boolean = dmx.getChannelCheck(I, selectedUniverse)
                        ' Selected cells get a dim fill with a black value and a white number.
                        ' Other cells are bright when they hold a value or are being checked, and
                        ' gray otherwise.
                        If channelSelect(I) Then
                            e.Graphics.FillRectangle(uiElements.ControlSelectDim, channelBounds(I))
                            font = New SolidBrush(Color.Black)
                            main = New SolidBrush(Color.White)
                        Else
                            If (data(I) > 0) Or checking Then
                                main = New SolidBrush(Color.White)
                                font = uiElements.ControlSelect
                            Else
                                main = New SolidBrush(Color.Gray)
                                font = uiElements.ControlSelectDim
                            End If
                        End If

                        Dim buttonText As String = data(I).ToString
                        If checking Then
                            buttonText = "CC"
                        End If

                        If (data(I) > 0) Or checking Then
                            If uiElements.currentValueMode = uiElements.ValueMode.Value_Percent Then
                                ' Percent mode rounds the byte, so 128 becomes 128 / 255 * 100 =
                                ' 50.2, shown as 50.
                                buttonText = CInt(data(I) / 255 * 100).ToString
                            End If
                            If checking Then
                                buttonText = "CC"
                            End If
                            ' Channel numbers are shown one-based, while the arrays are
                            ' zero-based.
                            e.Graphics.DrawString(I + 1, uiElements.standardFont, main, channelBounds(I), alignText)
                            e.Graphics.DrawString(buttonText, uiElements.standardFont, font, channelBounds(I), numeral)
                        Else
                            ' A zero cell that is not being checked shows only its channel number.
                            e.Graphics.DrawString(I + 1, uiElements.standardFont, main, channelBounds(I), alignText)

                        End If
                        ' A new brush is created for font only in the selected branch; otherwise
                        ' it is a shared uiElements brush, so it is disposed only in that case.
                        main.Dispose()
                        If channelSelect(I) Then
                            font.Dispose()
                        End If
                    End If

                    colCount = colCount + 1
                Next

                ' With 512 channels at 20 columns the last row index is 25, so 27 * 25 + 35 = 710.
                ' The scroll maximum is then 710 + 125 = 835.
                If (rowCount + 2) * buttonSizeY + headerHeight > Me.Height Then
                    vScrollBar.enabled = True
                    vScrollBar.Max = (rowCount + 2) * buttonSizeY + headerHeight + padding * rowCount
                Else
                    vScrollBar.enabled = False
                End If
            End If
            ' The base container draws after the grid, so its content sits on top.
            MyBase.container_Paint(sender, e)
            stopPaintTimer()
        Catch ex As Exception
            ' Paint errors are logged instead of being thrown from the paint handler.
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out one 30 x 25 button per configured universe, with a 5 px gap between buttons. Button
    ''' i starts at x = 25 + 35 * i, so button 2 starts at x = 95. The buttons scroll with the grid.
    ''' </summary>
    Private Sub buildButtons(ByVal gr As Graphics)
        Dim buttonSize As New Size(30, 25)
        Dim buttonLoc As Point = New Point(25, 5 - vScrollBar.scrollPos)
        Dim buttonPad As Integer = 5

        buttonBounds.Clear()

        For I = 0 To showManager.settings.getUniverseCount() - 1
            If I = 0 Then ' If the iteration is 0, draw the first button.
                buttonBounds.Add(New Rectangle(buttonLoc, buttonSize))
            Else ' Otherwise, create them inline with the button previously created.
                buttonBounds.Add(New Rectangle(buttonBounds(I - 1).Right + buttonPad, buttonBounds(I - 1).Y, buttonSize.Width, buttonSize.Height))
            End If

            'If this subwindow panel is the current selected container, the light button should be selected, otherwise not.  No parameter or a parameter of False can be passed here for an unlit/unselected button
            If I = selectedUniverse Then
                uiElements.addButton((I + 1), buttonBounds(I), gr, True)
            Else
                uiElements.addButton((I + 1), buttonBounds(I), gr, False)
            End If
        Next

    End Sub

End Class
