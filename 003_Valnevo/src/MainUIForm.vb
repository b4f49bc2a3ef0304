Imports System.Xml

''' <summary>
''' The console's main window. It creates the show, its outputs and its panels, lays the panels out
''' in nested splitters, hands the panels' and the model's events on to the model and runs the
''' output loop. The members that other classes call are Shared, so a call from a worker thread
''' reaches this window instead of creating a second default instance.
''' </summary>
Public Class MainUIForm

    ''' <summary>
    ''' Set by the update prompt at start-up: the window then closes without starting the show.
    ''' </summary>
    Public Shared abortStartup As Boolean = False
    Private Shared current As MainUIForm

    Friend files As FileIO
    Friend WithEvents showManager As ShowData
    Private WithEvents cueManager As CueManagement
    Private WithEvents transport As TransportControls
    Private WithEvents groupManager As GroupManagement

    ''' <summary>
    ''' The selection list that the programmer panels hold. It is kept as the show's selectedGroups
    ''' and changed in place, so every panel sees the same selection.
    ''' </summary>
    Private selection As List(Of Group)

    Private WithEvents timeline As TimelinePanel
    Private WithEvents cueEdit As CueEditorPanel
    Private WithEvents groupTree As groupsPanel
    Private WithEvents paletteView As PalettesPanel
    Private WithEvents effectView As EffectsPanel
    Private WithEvents submasterView As SubmastersPanel
    Private WithEvents cuelistView As ShowListPanel
    Private WithEvents positionView As PositionerPanel
    Private WithEvents colorPick As ColorPickerPanel
    Private WithEvents secondaryAttr As SecondaryAttributesPanel
    Private WithEvents intensityView As IntensityPanel
    Private effectSettingsView As EffectSettingsPanel
    Private WithEvents dmxOutView As DMXViewPanel
    Private WithEvents cueButtons As CueControlsPanel
    Friend panels As New List(Of Container)

    Private Const submasterCount As Integer = 64

#Region "Start and close"
    Private Sub MainUIForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        current = Me
        If abortStartup Then
            Close()
            Return
        End If
        startShow()
    End Sub

    ''' <summary>
    ''' The start: the show, then its panels and their layout, then the settings (the binding maps
    ''' find the panels' controls by their paths), then the output loop.
    ''' </summary>
    Private Sub startShow()
        files = New FileIO(Nothing)
        showManager = openShow(files)
        cueManager = showManager.cueManager
        transport = showManager.transport
        groupManager = showManager.groupManager
        selection = showManager.selectedGroups

        createPanels()
        If My.Computer.FileSystem.FileExists(App_Data() & "show\interface.xml") Then
            files.loadInterface()
        Else
            LoadInterface("")
            files.saveInterface("Default Layout", True)
        End If
        ' Panels save their parts through this from now on.
        Valnevo.Container.showFiles = files
        applySettings()
        showManager.isInitializing = False

        outputTimer.Start()
    End Sub

    ''' <summary>
    ''' The show in the order the model needs it: the attribute registry before the first group, the
    ''' outputs before the groups load their profiles, the submasters before groups.xml refers to
    ''' them, the groups before the cues, and the binding devices before the maps that use them.
    ''' Evaluation mode stays on until a key is registered.
    ''' </summary>
    Friend Shared Function openShow(ByVal files As FileIO) As ShowData
        AttributeRegistry.initialize()
        For Each a In AttributeRegistry.DefaultAttributeCategories
            AttributeRegistry.registerAttribute(a.Attribute, a.Category)
        Next

        Dim show As New ShowData(files)
        show.EvaluationMode = True
        show.outputData = New Output(show)
        show.outputData.initDMX(show.settings.getUniverseCount())
        For i As Integer = 0 To submasterCount - 1
            Dim s As New Submaster
            s.slot = i
            show.addSubmaster(s)
        Next

        files.LoadGroups(show.Effects, show.outputData)
        ' The cues keep only the attributes that the loaded groups have.
        show.loadShow()
        files.LoadPalettes()
        show.palettes.CleanEmptyGroups()
        BindingRegistry.RegisterDevices(show.settings)
        Return show
    End Function

    ''' <summary>
    ''' The licence prompt and the scripts' start hooks run once the window is on screen.
    ''' </summary>
    Private Sub MainUIForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If showManager Is Nothing Then Return
        askForRegistration()
        showManager.api.onStartup()
        showManager.api.onShowLoaded()
    End Sub

    Private Sub MainUIForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If showManager Is Nothing Then Return
        outputTimer.Stop()
        showManager.api.onShutdown()
        transport.stopPlayback()
        transport.Dispose()
        showManager.msc.closeOutput()
        showManager.outputData.Close()
    End Sub

    ''' <summary>
    ''' The output loop: effects and transitions move on, the groups compute their channels and
    ''' the frame goes out. The panels repaint themselves on their own timer; the effect settings
    ''' panel follows the running effects from here, as the effect editor's does from its own.
    ''' </summary>
    Private Sub outputTimer_Tick(sender As Object, e As EventArgs) Handles outputTimer.Tick
        Try
            showManager.Effects.Process()
            showManager.transitions.Process()
            showManager.groups.preOutput()
            showManager.groups.outputDMX()
            showManager.outputData.OutputDMX()
            effectSettingsView.UpdateEffects()
            effectSettingsView.invokeInvalidate()
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Locks the main window while a node editor is open: the window and its panels take no input
    ''' and the output loop pauses, since the editor drives its own output.
    ''' </summary>
    Public Shared Sub setFormActive(ByVal active As Boolean)
        If current Is Nothing Then Return
        current.Enabled = active
        For Each p In current.panels
            p.formActive = active
        Next
        If current.showManager IsNot Nothing Then current.outputTimer.Enabled = active
    End Sub

    ''' <summary>
    ''' Opens the MSC output and time code and loads the enabled binding maps as the show's settings
    ''' say: at start and after the settings dialog. The binding devices are registered first, at
    ''' start here and after the dialog by SystemSettings.importValues.
    ''' </summary>
    Private Sub applySettings()
        Dim settings As SystemSettings = showManager.settings
        showManager.msc.closeOutput()
        showManager.msc.stopMTC()
        If settings.midiOutEnabled AndAlso settings.MSCOutputDevice > -1 Then
            showManager.msc.initializeOutput(settings.MSCOutputDevice)
            ' A time code loop stopped just above stays busy until this thread has handled its end.
            While settings.midiTimeCodeOutEnabled AndAlso showManager.msc.startMTC() = -1
                Application.DoEvents()
            End While
        End If
        showManager.LoadBindings()
    End Sub
#End Region

#Region "Licence"
    ''' <summary>
    ''' Shown at every start and from the menu. Skip keeps evaluation mode; Register sends the key.
    ''' </summary>
    Private Sub askForRegistration()
        Dim dlg As New RegistrationDialog
        If dlg.ShowDialog(Me) = DialogResult.OK Then
            Select Case register(dlg.value)
                Case RestRegistration.RegistrationResponse.Success
                    MsgBox("Thank you for registering Valnevo.")
                Case RestRegistration.RegistrationResponse.InvalidKey
                    MsgBox("This key is not valid. Valnevo stays in evaluation mode.")
                Case RestRegistration.RegistrationResponse.TooManyUses
                    MsgBox("This key has been used too many times. Valnevo stays in evaluation mode.")
                Case Else
                    MsgBox("The registration server could not be reached. Valnevo stays in evaluation mode.")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Only a Success answer takes the show out of evaluation mode.
    ''' </summary>
    Friend Function register(ByVal key As Guid) As RestRegistration.RegistrationResponse
        Dim status As RestRegistration.RegistrationResponse = RestRegistration.RegistrationResponse.NotExecuted
        Try
            status = Rest.Register(key).StatusCode
        Catch ex As Exception
            Log.logError(ex.Message, ex.StackTrace)
        End Try
        If status = RestRegistration.RegistrationResponse.Success Then showManager.EvaluationMode = False
        Return status
    End Function
#End Region

#Region "Panels and layout"
    Private Sub createPanels()
        timeline = New TimelinePanel(showManager)
        cueEdit = New CueEditorPanel(showManager)
        groupTree = New groupsPanel(showManager, showManager.Effects, showManager.outputData)
        paletteView = New PalettesPanel(showManager)
        effectView = New EffectsPanel(showManager)
        submasterView = New SubmastersPanel(showManager)
        cuelistView = New ShowListPanel(files, showManager)
        positionView = New PositionerPanel(selection)
        colorPick = New ColorPickerPanel(selection)
        secondaryAttr = New SecondaryAttributesPanel(selection)
        intensityView = New IntensityPanel(selection)
        effectSettingsView = New EffectSettingsPanel(showManager, showManager.Effects)
        dmxOutView = New DMXViewPanel(showManager.outputData, showManager, selection)
        cueButtons = New CueControlsPanel()
        panels.AddRange({timeline, cueEdit, groupTree, paletteView, effectView, submasterView, cuelistView, positionView, colorPick, secondaryAttr, intensityView, effectSettingsView, dmxOutView, cueButtons})
        For Each p In panels
            p.Dock = DockStyle.Fill
        Next
    End Sub

    Private Function panelOfType(ByVal type As Container.PanelTypes) As Container
        For Each p In panels
            If p.ContainerType = type Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Horizontal splitters stack their two panes, vertical ones set them side by side.
    ''' </summary>
    Private Function split(ByVal orientation As Orientation, ByVal distance As Integer, ByVal first As Control, ByVal second As Control) As SplitContainer
        Dim s As SplitContainer
        If orientation = Orientation.Horizontal Then s = New SplitCont Else s = New VSSplitContainer
        s.Orientation = orientation
        s.Dock = DockStyle.Fill
        s.SplitterWidth = 2
        If first IsNot Nothing Then s.Panel1.Controls.Add(first)
        If second IsNot Nothing Then s.Panel2.Controls.Add(second)
        s.Tag = distance
        AddHandler s.SplitterMoved, AddressOf splitterMoved
        Return s
    End Function

    Private Function defaultLayout() As SplitContainer
        Return split(Orientation.Horizontal, 430,
            split(Orientation.Vertical, 440, groupTree,
                split(Orientation.Vertical, 400,
                    split(Orientation.Horizontal, 215, paletteView, split(Orientation.Vertical, 180, effectView, effectSettingsView)),
                    split(Orientation.Horizontal, 215,
                        split(Orientation.Vertical, 200, colorPick, positionView),
                        split(Orientation.Vertical, 200, split(Orientation.Horizontal, 40, intensityView, secondaryAttr), submasterView)))),
            split(Orientation.Vertical, 980,
                split(Orientation.Horizontal, 48, cueButtons,
                    split(Orientation.Horizontal, 170, timeline, cueEdit)),
                split(Orientation.Horizontal, 130, cuelistView, dmxOutView)))
    End Function

    ''' <summary>
    ''' Builds the splitters from the layout text (an empty text gives the default layout) and puts
    ''' the panels into them. Undo hands in an earlier copy: the panels that are there are moved into
    ''' the rebuilt splitters. Panels don't save while their state is set.
    ''' </summary>
    Public Shared Sub LoadInterface(ByVal data As String)
        If current Is Nothing Then Return
        Dim savedFiles As FileIO = Valnevo.Container.showFiles
        Valnevo.Container.showFiles = Nothing
        Try
            current.buildLayout(data)
        Finally
            Valnevo.Container.showFiles = savedFiles
        End Try
    End Sub

    Private Sub buildLayout(ByVal data As String)
        Dim states As New Dictionary(Of Container, List(Of Container.nameValuePair))
        Dim root As SplitContainer = Nothing
        For Each p In panels
            If p.Parent IsNot Nothing Then p.Parent.Controls.Remove(p)
        Next
        If data <> "" Then
            Try
                Dim doc As New XmlDocument
                doc.XmlResolver = Nothing
                doc.LoadXml(data)
                Dim top As XmlNode = doc.SelectSingleNode("/interface/split")
                If top IsNot Nothing Then root = TryCast(readLayoutNode(top, states), SplitContainer)
            Catch ex As Exception
                Log.logError(ex.Message, ex.StackTrace)
            End Try
        End If
        If root Is Nothing Then root = defaultLayout()

        Dim old As New List(Of Control)
        For Each c As Control In Controls
            If TypeOf c Is SplitContainer Then old.Add(c)
        Next
        For Each c In old
            Controls.Remove(c)
            c.Dispose()
        Next
        Controls.Add(root)
        root.BringToFront()
        setDistances(root)

        For Each s In states
            s.Key.setState(s.Value)
        Next
    End Sub

    Private Function readLayoutNode(ByVal node As XmlNode, ByVal states As Dictionary(Of Container, List(Of Container.nameValuePair))) As Control
        Select Case node.Name
            Case "split"
                Dim children As New List(Of Control)
                For Each child As XmlNode In node.ChildNodes
                    ' An empty pane is written as <empty/> and read as no control.
                    If child.Name = "split" Or child.Name = "panel" Or child.Name = "empty" Then children.Add(readLayoutNode(child, states))
                Next
                While children.Count < 2
                    children.Add(Nothing)
                End While
                Dim o As Orientation = [Enum].Parse(GetType(Orientation), node.SelectSingleNode("splitOrientation").InnerText)
                Return split(o, CInt(node.SelectSingleNode("splitDistance").InnerText), children(0), children(1))
            Case "panel"
                Dim p As Container = panelOfType([Enum].Parse(GetType(Container.PanelTypes), node.SelectSingleNode("panelType").InnerText))
                ' A panel named twice is placed once.
                If p Is Nothing OrElse p.Parent IsNot Nothing OrElse states.ContainsKey(p) Then Return Nothing
                Dim state As New List(Of Container.nameValuePair)
                For Each v As XmlNode In node.SelectNodes("panelState/panelVariable")
                    Dim pair As New Container.nameValuePair
                    pair.name = v.SelectSingleNode("panelVariableName").InnerText
                    pair.value = v.SelectSingleNode("panelVariableValue").InnerText
                    state.Add(pair)
                Next
                states.Add(p, state)
                Return p
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Distances are set from the outside in, once each splitter has its size.
    ''' </summary>
    Private Sub setDistances(ByVal s As SplitContainer)
        Dim distance As Integer = CInt(s.Tag)
        Dim length As Integer = If(s.Orientation = Orientation.Horizontal, s.Height, s.Width)
        If distance > 0 AndAlso distance < length - s.SplitterWidth Then s.SplitterDistance = distance
        For Each pane As SplitterPanel In {s.Panel1, s.Panel2}
            For Each c As Control In pane.Controls
                If TypeOf c Is SplitContainer Then setDistances(DirectCast(c, SplitContainer))
            Next
        Next
    End Sub

    ''' <summary>
    ''' A splitter that has moved saves the layout, as a panel's state change does. Setting the
    ''' distances while the layout loads saves nothing: the panels' files are put away then.
    ''' </summary>
    Private Sub splitterMoved(ByVal sender As Object, ByVal e As SplitterEventArgs)
        If Valnevo.Container.showFiles IsNot Nothing Then Valnevo.Container.showFiles.save(False, False, False, False, True, "Layout Changed")
    End Sub

    ''' <summary>
    ''' Writes the layout: each splitter's orientation and distance, and each panel's type and state.
    ''' </summary>
    Public Shared Sub buildInterfaceSave(ByVal sb As Text.StringBuilder)
        If current Is Nothing Then Return
        sb.AppendLine("<interface>")
        sb.AppendLine("<version>" & versionNum & "</version>")
        For Each c As Control In current.Controls
            If TypeOf c Is SplitContainer Then current.writeLayoutNode(c, sb)
        Next
        sb.AppendLine("</interface>")
    End Sub

    Private Sub writeLayoutNode(ByVal c As Control, ByVal sb As Text.StringBuilder)
        If TypeOf c Is SplitContainer Then
            Dim s As SplitContainer = DirectCast(c, SplitContainer)
            sb.AppendLine("<split>")
            sb.AppendLine("<splitOrientation>" & s.Orientation.ToString & "</splitOrientation>")
            sb.AppendLine("<splitDistance>" & s.SplitterDistance & "</splitDistance>")
            For Each pane As SplitterPanel In {s.Panel1, s.Panel2}
                If pane.Controls.Count > 0 Then writeLayoutNode(pane.Controls(0), sb) Else sb.AppendLine("<empty/>")
            Next
            sb.AppendLine("</split>")
        ElseIf TypeOf c Is Container Then
            Dim p As Container = DirectCast(c, Container)
            sb.AppendLine("<panel>")
            sb.AppendLine("<panelType>" & p.ContainerType.ToString & "</panelType>")
            sb.AppendLine("<panelState>")
            Dim state As List(Of Container.nameValuePair) = p.getState()
            If state IsNot Nothing Then
                For Each v In state
                    sb.AppendLine("<panelVariable>")
                    sb.AppendLine("<panelVariableName>" & Security.SecurityElement.Escape(v.name) & "</panelVariableName>")
                    sb.AppendLine("<panelVariableValue>" & Security.SecurityElement.Escape(v.value) & "</panelVariableValue>")
                    sb.AppendLine("</panelVariable>")
                Next
            End If
            sb.AppendLine("</panelState>")
            sb.AppendLine("</panel>")
        End If
    End Sub

    ''' <summary>
    ''' Model events may come from the transport's or a script's thread.
    ''' </summary>
    Private Sub onWindowThread(ByVal action As Action)
        If InvokeRequired Then BeginInvoke(action) Else action()
    End Sub

    Private Sub invalidatePanels()
        For Each p In panels
            p.Invalidate()
        Next
    End Sub
#End Region

#Region "Playback"
    Private Sub transportButton(ByVal b As CueControlsPanel.buttonType) Handles cueButtons.buttonPress, timeline.buttonPress, showManager.transportControls
        Select Case b
            Case CueControlsPanel.buttonType.PlayButton
                transport.PlayPause()
            Case CueControlsPanel.buttonType.ReverseButton
                transport.ReversePause()
            Case CueControlsPanel.buttonType.PauseButton
                If transport.isPlaying Then transport.stopPlayback()
            Case CueControlsPanel.buttonType.NextCue
                transport.nextCue()
            Case CueControlsPanel.buttonType.PreviousCue
                transport.PreviousCue()
            Case CueControlsPanel.buttonType.AddCue
                cueManager.addCue("Cue " & (showManager.cues.getChildCount + 1), TimeHandler.time, showManager.cues)
            Case CueControlsPanel.buttonType.UpdateCue
                cueManager.updateSelectedCue()
            Case CueControlsPanel.buttonType.Crossfade
                ' The toggle turns fading on or off for programmer changes and palette recalls.
                groupManager.crossfadeEnabled = Not groupManager.crossfadeEnabled
            Case CueControlsPanel.buttonType.Delete
                deleteSelectedCues()
            Case CueControlsPanel.buttonType.AddAudio
                addAudio()
        End Select
    End Sub

    Private Sub showManager_addNewCue(name As String, time As Double, parent As Cue, rebuildTracking As Boolean) Handles showManager.addNewCue
        cueManager.addCue(name, time, parent, rebuildTracking)
    End Sub

    ''' <summary>
    ''' The crossfade button's fade is the time a transition takes.
    ''' </summary>
    Private Sub cueButtons_fadeTimeChange(t As Double) Handles cueButtons.fadeTimeChange
        showManager.settings.crossfadeTime = t
    End Sub

    Private Sub deleteSelectedCues()
        For Each c In New List(Of Cue)(showManager.selectedCues)
            If c.getParent IsNot Nothing Then c.getParent.removeChildByID(c.getID)
        Next
        For Each a In New List(Of AudioProvider)(showManager.selectedAudio)
            showManager.audioTracks.Remove(a)
            a.Dispose()
        Next
        showManager.selectedCues.Clear()
        showManager.selectedAudio.Clear()
        cueEdit.setCue(Nothing)
        cueManager.updateSnapshots(showManager.cues, True, True, True, True)
        ' Saved here, since updateSnapshots saves nothing once the last cue is gone.
        files.saveCues("Cues Deleted")
    End Sub

    Private Sub addAudio()
        Dim ofd As New OpenFileDialog
        ofd.Filter = "Audio|*.wav;*.mp3"
        If ofd.ShowDialog(Me) = DialogResult.OK Then
            showManager.api.cues.addAudio(ofd.FileName, TimeHandler.time)
            files.saveCues("Audio Added")
            timeline.Invalidate()
        End If
    End Sub

    Private Sub timeChanged(t As Double, scrubbing As Boolean) Handles timeline.TimeChanged, cueEdit.TimeChanged
        transport.setPosition(t, scrubbing)
    End Sub

    Private Sub showManager_TimeChanged(time As Double, scrubbing As Boolean, fromEvent As Boolean, force As Boolean) Handles showManager.TimeChanged
        transport.setPosition(time, scrubbing, fromEvent, force)
    End Sub

    Private Sub transport_updatePanelTimes(t As Double) Handles transport.updatePanelTimes
        timeline.setTime(t)
    End Sub
#End Region

#Region "Cues and cuelists"
    Private Sub timeline_selectionChanged(cueList As List(Of Cue), audioList As List(Of AudioProvider)) Handles timeline.selectionChanged
        showManager.selectedCues = cueList
        showManager.selectedAudio = audioList
        If cueList.Count > 0 Then cueEdit.setCue(cueList(cueList.Count - 1))
        cueEdit.Invalidate()
    End Sub

    Private Sub timeline_cueDoubleClicked(c As Cue) Handles timeline.cueDoubleClicked
        cueEdit.setCue(c)
        cueEdit.Invalidate()
    End Sub

    Private Sub timeline_cueMoved(c As Cue, forceSave As Boolean, original As Boolean, rebuild As Boolean, skipSave As Boolean) Handles timeline.cueMoved
        cueManager.updateSnapshots(c, forceSave, original, rebuild, skipSave)
    End Sub

    Private Sub timeline_loadTracking(c As Cue, add As List(Of GroupData), cumulative As Boolean) Handles timeline.loadTracking
        cueManager.loadTracking(c, add, cumulative)
    End Sub

    Private Sub timeline_changeCueType(type As Cue.cueTypes) Handles timeline.changeCueType
        cueManager.cueTypeChanged(type)
    End Sub

    ''' <summary>
    ''' The editor saves the cue itself after raising this.
    ''' </summary>
    Private Sub cueEdit_updateCue(c As Cue) Handles cueEdit.updateCue
        cueManager.updateSnapshots(c, True, True, True, True)
    End Sub

    Private Sub cueEdit_updateOutput() Handles cueEdit.updateOutput
        transport.setPosition(TimeHandler.time, False, True, True)
    End Sub

    Private Sub cueManager_UpdateEffectInterfaces() Handles cueManager.UpdateEffectInterfaces
        onWindowThread(Sub()
                           timeline.Invalidate()
                           cueEdit.Invalidate()
                           effectView.Invalidate()
                       End Sub)
    End Sub

    Private Sub changeCueList(cuelist As String) Handles cuelistView.changeCueList, timeline.changeCueList
        showManager.selectCuelist(cuelist)
    End Sub

    Private Sub cuelistView_importCuelist(path As String) Handles cuelistView.importCuelist
        showManager.importCuelist(path)
    End Sub

    Private Sub showManager_ChangeCuelist(name As String) Handles showManager.ChangeCuelist
        onWindowThread(Sub()
                           cueEdit.setCue(Nothing)
                           timeline.buildMarkers()
                           invalidatePanels()
                       End Sub)
    End Sub

    ''' <summary>
    ''' The show has moved on to the added cuelist.
    ''' </summary>
    Private Sub showManager_CuelistAdded() Handles showManager.CuelistAdded
        onWindowThread(Sub()
                           cuelistView.RefreshList()
                           cueEdit.setCue(Nothing)
                           timeline.buildMarkers()
                           invalidatePanels()
                       End Sub)
    End Sub
#End Region

#Region "Selection and groups"
    Private Sub groupTree_SelectionChanged(g As List(Of Guid)) Handles groupTree.SelectionChanged
        Dim lst As New List(Of Group)
        For Each id In g
            Dim found As Group = showManager.groups.findByID(id)
            If found IsNot Nothing Then lst.Add(found)
        Next
        selectGroups(lst, False)
    End Sub

    Private Sub groupManager_SelectionChanged(gl As List(Of Group)) Handles groupManager.SelectionChanged
        onWindowThread(Sub() selectGroups(gl, True))
    End Sub

    ''' <summary>
    ''' The panels that change the show's selection themselves only say that it changed.
    ''' </summary>
    Private Sub selectionChangedElsewhere() Handles submasterView.SelectSubmasterGroups, dmxOutView.SelectGroup, showManager.GroupSelectionChanged
        onWindowThread(Sub() selectGroups(showManager.selectedGroups, True))
    End Sub

    Private Sub selectGroups(ByVal lst As List(Of Group), ByVal updateTree As Boolean)
        If lst IsNot selection Then
            Dim copy As New List(Of Group)(lst)
            selection.Clear()
            selection.AddRange(copy)
        End If
        showManager.selectedGroups = selection
        If updateTree Then groupTree.setSelection(selection)
        secondaryAttr.selectionChanged(selection)
        dmxOutView.SetSelected(selection)
        invalidatePanels()
    End Sub

    Private Sub groupManager_invalidatePanels() Handles groupManager.invalidatePanels
        onWindowThread(AddressOf invalidatePanels)
    End Sub

    Private Sub groupTree_ButtonPress(bType As groupsPanel.ButtonType, grps As List(Of Guid)) Handles groupTree.ButtonPress
        Dim lst As New List(Of Group)
        For Each id In grps
            Dim g As Group = showManager.groups.findByID(id)
            If g IsNot Nothing Then lst.Add(g)
        Next
        Select Case bType
            Case groupsPanel.ButtonType.Hold
                For Each g In lst
                    g.setHold(Not g.isHold)
                Next
            Case groupsPanel.ButtonType.ClearTracking
                For Each g In lst
                    g.clearTracking()
                Next
                cueManager.updateSnapshots(Nothing, False)
            Case groupsPanel.ButtonType.Delete
                For Each g In lst
                    selection.Remove(g)
                    g.remove()
                Next
                files.save(False, True, False, False, True, "Group Deleted")
                cueManager.updateSnapshots(Nothing, False)
            Case groupsPanel.ButtonType.MoveToNewGroup
                If lst.Count > 0 AndAlso lst(0).getParent IsNot Nothing Then
                    Dim parent As Group = lst(0).getParent
                    parent.addChild("New Group")
                    Dim newGroup As Group = parent.getChild(parent.getChildCount - 1)
                    For Each g In lst
                        g.moveToGroup(newGroup)
                    Next
                    files.save(False, True, False, False, True, "Moved To New Group")
                    groupTree.buildGroups()
                End If
        End Select
        groupTree.Invalidate()
    End Sub

    Private Sub groupTree_RebuildCues(c As Cue, forceSave As Boolean) Handles groupTree.RebuildCues
        cueManager.updateSnapshots(c, forceSave)
    End Sub

    Private Sub groupTree_releaseGroups() Handles groupTree.releaseGroups
        groupManager.releaseGroups()
    End Sub
#End Region

#Region "Programmer, palettes and effects"
    Private Sub colorPick_colorChanged(c As Color) Handles colorPick.colorChanged
        groupManager.addTransition(Nothing, AttributeRegistry.getIndex("Color Red"), 0, c.R * 256)
        groupManager.addTransition(Nothing, AttributeRegistry.getIndex("Color Green"), 0, c.G * 256)
        groupManager.addTransition(Nothing, AttributeRegistry.getIndex("Color Blue"), 0, c.B * 256)
    End Sub

    Private Sub positionView_positionChanged(x As Integer, y As Integer, affectedAxis As PositionerPanel.axis) Handles positionView.positionChanged
        If affectedAxis <> PositionerPanel.axis.Y Then groupManager.addTransition(Nothing, AttributeRegistry.getIndex("Pan"), 0, x)
        If affectedAxis <> PositionerPanel.axis.X Then groupManager.addTransition(Nothing, AttributeRegistry.getIndex("Tilt"), 0, y)
    End Sub

    Private Sub secondaryAttr_secondaryAttributeChanged(AttrType As Integer, value As Integer) Handles secondaryAttr.secondaryAttributeChanged
        groupManager.addTransition(Nothing, AttrType, 0, value)
    End Sub

    Private Sub intensityView_intensityChanged(value As Integer, override As Boolean) Handles intensityView.intensityChanged
        groupManager.addTransition(Nothing, AttributeRegistry.getIndex("Intensity"), 0, value)
    End Sub

    Private Sub releaseAttribute(attr As Integer) Handles colorPick.releaseAttribute, positionView.releaseAttribute, secondaryAttr.releaseAttribute, intensityView.releaseAttribute
        groupManager.releaseGroupAttribute(attr)
    End Sub

    Private Sub paletteView_updateCuePalettes(p As Guid) Handles paletteView.updateCuePalettes
        cueManager.UpdateCuePaletteData(p)
    End Sub

    ''' <summary>
    ''' An effect from the library starts disabled; applied from the panel, it runs at once.
    ''' </summary>
    Private Sub effectView_EffectSelected(path As String, name As String) Handles effectView.EffectSelected
        showManager.Effects.addEffect(New List(Of Group)(selection), path, name)
        Dim added As List(Of EffectData) = showManager.Effects.getAllEffectData()
        showManager.Effects.setEffectEnabled(added(added.Count - 1).id, True)
    End Sub

    ''' <summary>
    ''' An effect handed back by an editor runs on the selection, or where the editor put it when
    ''' nothing is selected.
    ''' </summary>
    Private Sub effectView_EffectApplied(ef As Effect) Handles effectView.EffectApplied
        showManager.Effects.addEffect(ef)
        If selection.Count > 0 Then showManager.Effects.setEffectGroups(ef.id, New List(Of Group)(selection))
    End Sub
#End Region

#Region "Menu"
    ''' <summary>
    ''' The menu takes its letters with Alt only, as on Windows. Mono hands it plain letters as
    ''' well, and those then never reach the panel that has focus.
    ''' </summary>
    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
        Return (ModifierKeys And Keys.Alt) = Keys.Alt AndAlso MyBase.ProcessMnemonic(charCode)
    End Function

    ''' <summary>
    ''' After a whole show is replaced, the panels rebuild from the model. The palette panel's
    ''' buttons are part of the layout, so the callers load an opened show's layout or empty the
    ''' panel for a new show first.
    ''' </summary>
    Private Sub showReloaded()
        selectGroups(New List(Of Group), True)
        groupTree.buildGroups()
        cuelistView.RefreshList()
        cueEdit.setCue(Nothing)
        timeline.buildMarkers()
        invalidatePanels()
        showManager.api.onShowLoaded()
    End Sub

    Private Sub NewShowMenuItem_Click(sender As Object, e As EventArgs) Handles NewShowMenuItem.Click
        If MsgBox("Are you sure you want to start a new show?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            showManager.clearShow()
            paletteView.clearPalettes()
            showReloaded()
        End If
    End Sub

    Private Sub OpenProjectMenuItem_Click(sender As Object, e As EventArgs) Handles OpenProjectMenuItem.Click
        openShowFile("Valnevo Show|*.show", Sub() files.LoadZipped(showManager.Effects, showManager.outputData))
    End Sub

    Private Sub SaveProjectAsMenuItem_Click(sender As Object, e As EventArgs) Handles SaveProjectAsMenuItem.Click
        Dim sfd As New SaveFileDialog With {.Filter = "Valnevo Show|*.show"}
        If sfd.ShowDialog(Me) = DialogResult.OK Then
            files.SetProjectPath(sfd.FileName)
            files.SaveAsZipped()
        End If
    End Sub

    Private Sub BundleShowMenuItem_Click(sender As Object, e As EventArgs) Handles BundleShowMenuItem.Click
        Dim sfd As New SaveFileDialog With {.Filter = "Valnevo Bundle|*.show"}
        ' The bundle becomes the project path, so an earlier bundle of that name is the copy kept.
        If sfd.ShowDialog(Me) = DialogResult.OK Then
            files.SetProjectPath(sfd.FileName)
            files.BundleShow(sfd.FileName)
        End If
    End Sub

    Private Sub OpenBundleMenuItem_Click(sender As Object, e As EventArgs) Handles OpenBundleMenuItem.Click
        openShowFile("Valnevo Bundle|*.show", Sub() files.LoadBundled(showManager.Effects, showManager.outputData))
    End Sub

    ''' <summary>
    ''' Opens the project or bundle chosen with the load given. A file that is not one is reported
    ''' as an invalid audio file is, and the open show and its path stay.
    ''' </summary>
    Private Sub openShowFile(ByVal filter As String, ByVal load As Action)
        Dim ofd As New OpenFileDialog With {.Filter = filter}
        If ofd.ShowDialog(Me) = DialogResult.OK Then
            Dim openPath As String = files.GetProjectPath()
            files.SetProjectPath(ofd.FileName)
            Try
                load()
            Catch ex As Exception
                MsgBox("Invalid show file", MsgBoxStyle.Critical)
                files.SetProjectPath(openPath)
                Return
            End Try
            files.loadInterface()
            showReloaded()
        End If
    End Sub

    Private Sub ExportCuelistMenuItem_Click(sender As Object, e As EventArgs) Handles ExportCuelistMenuItem.Click
        Dim sfd As New SaveFileDialog With {.Filter = "Cuelist|*.xml", .FileName = showManager.cues.path}
        If sfd.ShowDialog(Me) = DialogResult.OK Then files.exportCues(sfd.FileName)
    End Sub

    Private Sub ExportPDFMenuItem_Click(sender As Object, e As EventArgs) Handles ExportPDFMenuItem.Click
        Dim pdf As New ExportPDF(showManager)
        pdf.ExportChannelList()
    End Sub

    Private Sub UndoMenuItem_Click(sender As Object, e As EventArgs) Handles UndoMenuItem.Click
        undone(files.Undo())
    End Sub

    Private Sub RedoMenuItem_Click(sender As Object, e As EventArgs) Handles RedoMenuItem.Click
        undone(files.Redo())
    End Sub

    ''' <summary>
    ''' Position k of the list is what k undos reach; the first entry is the current state.
    ''' </summary>
    Private Sub UndoListMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles UndoListMenuItem.DropDownOpening
        UndoListMenuItem.DropDownItems.Clear()
        Dim undoList As List(Of String) = files.getUndoList()
        For k As Integer = 0 To undoList.Count - 1
            Dim steps As Integer = k
            Dim item As New ToolStripMenuItem(undoList(k)) With {.Checked = (k = 0)}
            AddHandler item.Click, Sub()
                                       If steps > 0 Then
                                           files.listUndo(steps - 1)
                                           undone(New List(Of FileIO.saveType) From {FileIO.saveType.group, FileIO.saveType.palette, FileIO.saveType.cue})
                                       End If
                                   End Sub
            UndoListMenuItem.DropDownItems.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' The interface part is applied by FileIO itself; the other parts need their panels rebuilt.
    ''' The palette panel reads its palettes from the model as it paints.
    ''' </summary>
    Private Sub undone(ByVal types As List(Of FileIO.saveType))
        If types.Contains(FileIO.saveType.group) Then groupTree.buildGroups()
        If types.Contains(FileIO.saveType.cue) Or types.Contains(FileIO.saveType.audio) Then
            cueEdit.setCue(Nothing)
            timeline.buildMarkers()
        End If
        invalidatePanels()
    End Sub

    ''' <summary>
    ''' On OK the dialog's values become the show's settings, are saved, and the outputs, MIDI
    ''' devices, binding maps and audio input are set up again with them.
    ''' </summary>
    Private Sub SettingsMenu_Click(sender As Object, e As EventArgs) Handles SettingsMenu.Click
        Dim dlg As New settingsDialog(showManager.settings)
        If dlg.ShowDialog(Me) = DialogResult.OK Then
            showManager.settings.importValues(dlg.values)
            showManager.settings.Save()
            showManager.outputData.initDMX(showManager.settings.getUniverseCount())
            showManager.AudioIn.reinitialize(showManager.settings.AudioInputPort, showManager.settings.AudioInput)
            applySettings()
        End If
    End Sub

    Private Sub BindingsMenu_DropDownOpening(sender As Object, e As EventArgs) Handles BindingsMenu.DropDownOpening
        While BindingsMenu.DropDownItems.Count > 1
            BindingsMenu.DropDownItems.RemoveAt(1)
        End While
        If Not My.Computer.FileSystem.DirectoryExists(App_Data() & "Bindings") Then Return
        For Each f In My.Computer.FileSystem.GetFiles(App_Data() & "Bindings", Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
            Dim name As String = IO.Path.GetFileNameWithoutExtension(f)
            Dim map As New ToolStripMenuItem(name)
            Dim edit As New ToolStripMenuItem("Edit")
            AddHandler edit.Click, Sub() editBindingMap(name)
            Dim enabled As New ToolStripMenuItem("Enabled") With {.Checked = showManager.settings.enabledBindingMaps.Contains(name)}
            AddHandler enabled.Click, Sub() enableBindingMap(name, Not enabled.Checked)
            map.DropDownItems.AddRange({edit, enabled})
            BindingsMenu.DropDownItems.Add(map)
        Next
    End Sub

    Private Sub NewBindingMapMenuItem_Click(sender As Object, e As EventArgs) Handles NewBindingMapMenuItem.Click
        Dim dlg As New textDialog("", "Binding Map Name:")
        If dlg.ShowDialog(Me) = DialogResult.OK AndAlso IsAlphaNumeric(dlg.Value) Then editBindingMap(dlg.Value)
    End Sub

    Private Sub editBindingMap(ByVal name As String)
        Dim nodes As New BindingNodeContainer
        nodes.loadNodes("Bindings\" & name & ".xml")
        Dim editor As New BindingNodesForm
        editor.initialize(nodes)
        AddHandler editor.saveFinished, Sub() showManager.LoadBindings()
        editor.Show()
    End Sub

    ''' <summary>
    ''' The enabled maps are kept by name in show\settings.xml and loaded at once.
    ''' </summary>
    Friend Sub enableBindingMap(ByVal name As String, ByVal enable As Boolean)
        showManager.settings.enabledBindingMaps.Remove(name)
        If enable Then showManager.settings.enabledBindingMaps.Add(name)
        showManager.settings.Save()
        showManager.LoadBindings()
    End Sub

    Private Sub AddonsMenu_DropDownOpening(sender As Object, e As EventArgs) Handles AddonsMenu.DropDownOpening
        AddonsMenu.DropDownItems.Clear()
        For Each a In showManager.api.addons
            Dim addon As Addon = a
            Dim item As New ToolStripMenuItem(addon.addonName)
            Dim execute As New ToolStripMenuItem("Execute") With {.Enabled = addon.addonEnabled And (addon.canExecute Or addon.canExecuteAsync)}
            AddHandler execute.Click, Sub() showManager.api.executeScript(addon.addonName)
            Dim edit As New ToolStripMenuItem("Edit") With {.Enabled = addon.addonEnabled And addon.canEdit}
            AddHandler edit.Click, Sub() showManager.api.editScript(addon.addonName)
            Dim enabled As New ToolStripMenuItem("Enabled") With {.Checked = addon.addonEnabled}
            AddHandler enabled.Click, Sub() enableAddon(addon, Not addon.addonEnabled)
            item.DropDownItems.AddRange({execute, edit, enabled})
            AddonsMenu.DropDownItems.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' The enabled addons are kept by entry path in addons\settings.xml.
    ''' </summary>
    Friend Sub enableAddon(ByVal addon As Addon, ByVal enable As Boolean)
        addon.addonEnabled = enable
        Dim enabledAddons As List(Of String) = showManager.settings.getEnabledAddons()
        enabledAddons.Remove(addon.addonEntryPath)
        If enable Then enabledAddons.Add(addon.addonEntryPath)
        showManager.settings.setEnabledAddons(enabledAddons)
        showManager.settings.saveAddons()
    End Sub

    Private audioPlayerWindow As Form

    Private Sub AudioPlayerMenuItem_Click(sender As Object, e As EventArgs) Handles AudioPlayerMenuItem.Click
        If audioPlayerWindow Is Nothing Then
            audioPlayerWindow = New Form With {.Text = "Audio Player", .ClientSize = New Size(500, 70)}
            audioPlayerWindow.Controls.Add(New audioPlayer With {.Dock = DockStyle.Fill})
            ' Closed by the user, the window hides, so the player keeps its track; it closes with
            ' the main window.
            AddHandler audioPlayerWindow.FormClosing, Sub(s As Object, args As FormClosingEventArgs)
                                                          If args.CloseReason <> CloseReason.UserClosing Then Return
                                                          args.Cancel = True
                                                          audioPlayerWindow.Hide()
                                                      End Sub
        End If
        audioPlayerWindow.Show(Me)
    End Sub

    Private Sub MobileControlMenuItem_Click(sender As Object, e As EventArgs) Handles MobileControlMenuItem.Click
        Dim dlg As New qrCodeDialog(GetIPAddress().ToString)
        dlg.ShowDialog(Me)
    End Sub

    Private Sub RegisterMenuItem_Click(sender As Object, e As EventArgs) Handles RegisterMenuItem.Click
        askForRegistration()
    End Sub
#End Region

End Class
