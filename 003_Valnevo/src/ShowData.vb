''' <summary>
''' Holds the state of an open show and coordinates changes to it: a list of cuelists, each a
''' container of a cue tree, command markers and audio tracks, plus the group rig, effects,
''' palettes, submasters, group shortcuts and binding maps. One cuelist is current at a time through
''' index, and the cues, markers and audioTracks properties all read the container at that position,
''' so most cuelist operations first move index and then call files.LoadCues, files.save or
''' transport code that acts on the current cuelist. Cuelists are matched to the .xml files in the
''' show's cues folder under App_Data, which loading, adding, renaming, deleting and importing read
''' or change before saving. Scripting API events are re-raised as this class's own events, and
''' requests such as adding a cue or changing group selection are broadcast as events for listeners.
''' Most cuelist list work is serialized on cueSyncObject and submaster work on subSyncObject.
''' </summary>
Public Class ShowData
    ''' <summary>
    ''' These managers, like the other members created with Me below, receive the instance before
    ''' the constructor body runs, so they must not rely on files being set yet.
    ''' </summary>
    Public WithEvents cueManager As New CueManagement(Me)
    Public WithEvents transport As New TransportControls(Me)
    Public groupManager As New GroupManagement(Me)

    ''' <summary>
    ''' Backing value for index; only sortCuelists writes it directly, which skips the audio pausing
    ''' and selection clearing that the setter performs.
    ''' </summary>
    Private indexVal As Integer
    Public EvaluationMode As Boolean = False
    Public OutputShutoff As Boolean = False
    Private cuelistData As New List(Of cueDataContainer)
    Public Effects As New effectContainer(Me)
    ''' <summary>
    ''' Root of the group hierarchy, built over the shared effect container; getAllProfileFiles
    ''' walks its bottom-most children.
    ''' </summary>
    Public groups As New Group("Full Rig", Effects)
    Public settings As New SystemSettings(True)
    Public transitions As New Transition(Me)
    Public palettes As New PaletteManager(Me)
    Public WithEvents submasters As New System.Collections.ObjectModel.ObservableCollection(Of Submaster)

    Public Delegate Sub TimeChangedEventHandler(time As Double, scrubbing As Boolean, fromEvent As Boolean, force As Boolean)
    Public Event TimeChanged As TimeChangedEventHandler
    Public Delegate Sub ChangeCuelistEventHandler(name As String)
    Public Event ChangeCuelist As ChangeCuelistEventHandler
    Public Delegate Sub CuelistAddedEventHandler()
    Public Event CuelistAdded As CuelistAddedEventHandler
    Public Delegate Sub GroupSelectionChangedEventHandler()
    Public Event GroupSelectionChanged As GroupSelectionChangedEventHandler

    Public msc As New MidiShowControl.MSC()
    Public api As New ScriptingAPI(Me)
    Public outputData As Output
    ''' <summary>
    ''' Field initializers run in declaration order, so settings above is already constructed when
    ''' its audio input port and device are read here.
    ''' </summary>
    Public AudioIn As AudioInput = New AudioInput(settings.AudioInputPort, settings.AudioInput)
    Public haltThreads As Boolean = False
    Public Delegate Sub transportControlsEventHandler(b As CueControlsPanel.buttonType)
    Public Event transportControls As transportControlsEventHandler
    Public Delegate Sub addNewCueEventHandler(name As String, time As Double, parent As Cue, rebuildTracking As Boolean)
    Public Event addNewCue As addNewCueEventHandler

    Public Property index As Integer
        Get
            Return indexVal
        End Get
        Set(value As Integer)
            ' Switching cuelists pauses and locks every track of the outgoing cuelist; audioTracks
            ' still reads the old index at this point.
            If data.Count > 0 Then
                For Each a In Me.audioTracks
                    a.Pause()
                    a.lockTrack = True
                Next
            End If

            ' Spins, yielding the time slice, until groups reports the thread as valid, then
            ' records this thread's id as the lock holder while the index changes and the cue
            ' selection is cleared; -1 releases it.
            If Not (Me.groups.isThreadValid) Then
                While Not (Me.groups.isThreadValid)
                    Threading.Thread.Yield()
                End While
            End If
            Me.groups.setThreadLock(System.Threading.Thread.CurrentThread.ManagedThreadId)
            indexVal = value
            Me.selectedCues.Clear()
            Me.groups.setThreadLock(-1)

            ' When data is non-empty, value must be a valid position in it, because the new
            ' cuelist's tracks are unlocked by indexing cuelistData directly.
            If data.Count > 0 Then
                For Each a In cuelistData(indexVal).audio
                    a.lockTrack = False
                Next
            End If
        End Set
    End Property

    Public Property data As List(Of cueDataContainer)
        Get
            ' The lock covers only reading or swapping the list reference; the methods below that
            ' walk or change the list hold cueSyncObject for that.
            SyncLock cuelistData
                Return cuelistData
            End SyncLock
        End Get
        Set(value As List(Of cueDataContainer))
            SyncLock cuelistData
                cuelistData = value
            End SyncLock
        End Set
    End Property

    Private selGroups As New List(Of Group)
    Public Property selectedGroups As List(Of Group)
        Get
            SyncLock selGroups
                Return selGroups
            End SyncLock
        End Get
        Set(value As List(Of Group))
            SyncLock Me.selGroups
                Me.selGroups = value
            End SyncLock
        End Set
    End Property

    Public isInitializing As Boolean = True
    Public bindingContainers As New List(Of BindingNodeContainer)
    Private selCues As New List(Of Cue)
    Public Property selectedCues As List(Of Valnevo.Cue)
        Get
            SyncLock selCues
                Return selCues
            End SyncLock
        End Get
        Set(value As List(Of Valnevo.Cue))
            SyncLock selCues
                selCues = Value
            End SyncLock
        End Set
    End Property

    Private selAudio As New List(Of AudioProvider)
    Public Property selectedAudio As List(Of AudioProvider)
        Get
            SyncLock selAudio
                Return selAudio
            End SyncLock
        End Get
        Set(value As List(Of AudioProvider))
            SyncLock selAudio
                selAudio = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Numbered shortcut that recalls a set of groups by their IDs; being a value type, entries
    ''' taken from groupShortcuts are copies and must be stored back after changes.
    ''' </summary>
    Public Structure groupShortcut
        Public index As Integer
        Public groups As List(Of Guid)
    End Structure
    Public groupShortcuts As New List(Of groupShortcut)

    Dim cueSyncObject As New Object
    Dim groupSyncObject As New Object
    Public files As FileIO

    ''' <summary>
    ''' Links the file layer back to this instance and forwards the scripting API's time and
    ''' transport events through the private handlers below.
    ''' </summary>
    Public Sub New(f As Valnevo.FileIO)
        files = f
        files.showManager = Me

        AddHandler api.timeChanged, AddressOf changeTime
        AddHandler api.transportControls, AddressOf handleTransportControls
    End Sub

    Private Sub changeTime(time As Double, scrubbing As Boolean, fromEvent As Boolean, force As Boolean)
        RaiseEvent TimeChanged(time, scrubbing, fromEvent, force)
    End Sub

    Private Sub handleTransportControls(b As CueControlsPanel.buttonType)
        RaiseEvent transportControls(b)
    End Sub

    Public Sub addCue(name As String, time As Double, parent As Cue, rebuildTracking As Boolean)
        RaiseEvent addNewCue(name, time, parent, rebuildTracking)
    End Sub

    Public Sub changeGroupSelection()
        RaiseEvent GroupSelectionChanged()
    End Sub

    Dim subSyncObject As New Object

    Public Function getAllAudioFiles() As List(Of String)
        Dim l As New List(Of String)
        SyncLock cueSyncObject
            For Each cue In data
                For Each t In cue.audio
                    l.Add(t.filePath)
                Next
            Next
        End SyncLock
        Return l
    End Function

    ''' <summary>
    ''' Each cue tree appends its own effect file paths to the shared list, so results from all
    ''' cuelists are concatenated with no duplicate removal.
    ''' </summary>
    Public Function getAllEffectFiles() As List(Of String)
        Dim l As New List(Of String)
        SyncLock cueSyncObject
            For Each cuelist In data
                cuelist.cues.getAllEffects(l)
            Next
        End SyncLock
        Return l
    End Function

    ''' <summary>
    ''' Collects each distinct profile path used by the leaf groups; groups without a profile are
    ''' skipped and repeated paths are kept once.
    ''' </summary>
    Public Function getAllProfileFiles() As List(Of String)
        Dim gl As New List(Of Group)
        groups.getBottomMostChildren(gl)

        Dim l As New List(Of String)
        For Each g In gl
            Dim p As Profile = g.getProfile()
            If Not (IsNothing(p)) AndAlso Not (l.Contains(p.getPath())) Then l.Add(p.getPath())
        Next

        Return l
    End Function

    Public Function getCuelistName(index As Integer) As String
        Dim path As String
        SyncLock cueSyncObject
            path = data(index).cues.path
        End SyncLock
        Return path
    End Function

    Public Sub getNewCuelists()
        ' Appends a container for each top-level .xml file whose name matches no loaded cuelist
        ' path. Example: data holds Main.xml and the folder holds Main.xml and Extra.xml, so one
        ' container is added, selected and loaded from Extra.xml, then given a fresh ID; index
        ' stays on the last one added.
        Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles((common.App_Data() & "show\cues\"), Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
        SyncLock cueSyncObject
            For f = 0 To files.Count - 1
                Dim found As Boolean = False
                For d = 0 To data.Count - 1
                    If data(d).cues.path = IO.Path.GetFileName(files(f)) Then
                        found = True
                        Exit For
                    End If
                Next
                If (found = False) Then
                    data.Add(New cueDataContainer(New Cue("Timeline"), New List(Of CommandMarker), New List(Of AudioProvider)))
                    index = data.Count - 1
                    Me.files.LoadCues(IO.Path.GetFileName(files(f)), "")

                    Me.cues.setID(Guid.NewGuid())
                End If
            Next
        End SyncLock
    End Sub

    Public ReadOnly Property cues() As Cue
        Get
            Dim c As Cue
            SyncLock cueSyncObject
                c = data(index).cues
            End SyncLock
            Return c
        End Get
    End Property

    Public ReadOnly Property audioTracks() As List(Of AudioProvider)
        Get
            Dim a As List(Of AudioProvider)
            SyncLock cueSyncObject
                ' When index is past the end, a new empty list is returned, so changes made to it
                ' are not stored in any cuelist.
                If index < data.Count Then
                    a = data(index).audio
                Else
                    a = New List(Of AudioProvider)
                End If
            End SyncLock
            Return a
        End Get
    End Property

    Public ReadOnly Property markers() As List(Of CommandMarker)
        Get
            Dim m As List(Of CommandMarker)
            SyncLock cueSyncObject
                m = data(index).markers
            End SyncLock
            Return m
        End Get
    End Property

    Public Sub loadShow()
        ' Resetting index before clearing runs the setter while the old cuelists still exist,
        ' pausing and locking their tracks.
        index = 0
        data.Clear()
        selectedGroups.Clear()
        selectedCues.Clear()

        Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles((common.App_Data() & "show\cues\"), Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
        SyncLock cueSyncObject
            If (files.Count > 0) Then
                For f = 0 To files.Count - 1
                    ' Each file gets its own container and index is moved onto it before
                    ' files.LoadCues is called, so the load lands on the current cuelist.
                    data.Add(New cueDataContainer(New Cue("Timeline"), New List(Of CommandMarker), New List(Of AudioProvider)))
                    index = f
                    ' Example: "C:\x\show\cues\Main.xml" gives "Main.xml", whichever separator the
                    ' file system returns.
                    Me.files.LoadCues(IO.Path.GetFileName(files(f)), "")
                Next
            Else
                ' With no cuelist files, one default cuelist is loaded from Cues.xml.
                data.Add(New cueDataContainer(New Cue("Timeline"), New List(Of CommandMarker), New List(Of AudioProvider)))
                index = 0
                Me.files.LoadCues("Cues.xml", "")
            End If
        End SyncLock

        index = 0

        ' The owner form is created TopMost so the upgrade notice appears above other windows; a
        ' backup is saved first and the flag is reset afterwards.
        If Me.files.ShowUpdated Then
            Me.files.SaveBackup()
            Dim s As String = String.Format("{0}.{1}.{2}.{3}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)
            Using owner As New Form With {.TopMost = True}
                MessageBox.Show(owner, "This show was out of date and has been updated to work with Valnevo " & s & ". These changes have not yet been saved to the original *.show file.")
            End Using
            Me.files.ShowUpdated = False
        End If
    End Sub

    Public Sub addCuelist()
        ' Adds a cuelist named Cues and discards the returned message, so nothing is added when
        ' Cues.xml already exists or the name is rejected.
        addCuelist("Cues")
    End Sub

    Public Function addCuelist(name As String) As String
        Dim ret As String = ""
        ' Returns an empty string on success or a message explaining why the name was refused. The
        ' existing-file check runs after the filename check, so its message takes priority when
        ' both apply.
        If common.IsAlphaNumeric(name) And name.Length > 0 Then
            If (name.Contains("\") Or name.Contains("/") Or Not (common.FilenameIsOK(name))) Then
                ret = "Invalid Filename"
            End If
            If (My.Computer.FileSystem.FileExists(common.App_Data() & "show\cues\" & name & ".xml")) Then
                ret = "A cuelist with this name already exists."
            End If

            If ret = "" Then
                ' The new cuelist becomes current before loading so files.LoadCues, the snapshot
                ' update and the save all act on it; CuelistAdded is raised last.
                Dim c As New cueDataContainer(New Valnevo.Cue("Timeline"), New List(Of CommandMarker), New List(Of AudioProvider))
                SyncLock cueSyncObject
                    data.Add(c)
                    index = data.Count - 1
                    Me.files.LoadCues(name & ".xml", "")
                    c.cues.rebuilding = True
                End SyncLock
                cueManager.updateSnapshots(Me.cues, True, True, True, False)
                files.save(True, True, True, True, True, "New Cuelist")
                RaiseEvent CuelistAdded()
            End If
        Else
            ret = "Cuelist names may only contain letters, numbers, and the following characters _ , ( ) ^ + = # $ % @ ! ;"
        End If
        Return ret
    End Function

    Public Sub clearCuelists()
        ' Every cuelist's audio is disposed before the file layer clears its cuelists and before
        ' the list is emptied.
        For Each c In data
            ClearAudioTracks(c.audio)
        Next
        files.clearCuelists()

        SyncLock cueSyncObject
            data.Clear()
            ' SyncLock is re-entrant for the same thread, so addCuelist taking cueSyncObject again
            ' here does not block; it leaves one default cuelist.
            addCuelist()
        End SyncLock
        files.save(True, True, True, True, True, "Cleared Cuelists")
    End Sub

    Public Sub ClearAudioTracks(audio As List(Of AudioProvider))
        For Each a In audio
            a.Dispose()
        Next
        audio.Clear()
    End Sub

    Public Sub ClearShowAudioTracks()
        For Each d In cuelistData
            For Each a In d.audio
                a.Dispose()
            Next
            d.audio.Clear()
        Next
        ' Every track was already disposed above; this clears the current cuelist's list again, or
        ' a throwaway list when index is out of range.
        audioTracks.Clear()
    End Sub

    Public Function getCuelistCount() As Integer
        Return data.Count
    End Function

    ''' <summary>
    ''' Reorders data to follow the given names, compared case-insensitively with .xml appended, by
    ''' moving a mismatched entry to the end and retrying that position. Example: data B,A,C with
    ''' files A,B,C gives A,C,B, then A,B,C. Every name in files must exist in data or the loop
    ''' never ends.
    ''' </summary>
    Public Sub sortCuelists(files As List(Of String))
        Dim c As Guid
        SyncLock cueSyncObject
            c = Me.cues.getID()
            Dim i As Integer = 0
            While (i < files.Count)
                If data(i).cues.path.ToLower <> (files(i).ToLower() & ".xml") Then
                    Dim cuelist As cueDataContainer = data(i)
                    data.RemoveAt(i)
                    data.Add(cuelist)
                Else
                    i += 1
                End If
            End While

            ' Restores the selection to the cuelist that was current before sorting, by ID,
            ' writing indexVal directly.
            For s = 0 To data.Count - 1
                If data(s).cues.getID() = c Then
                    indexVal = s
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' cuelist is a file name including .xml. Live group output is captured into startCrossfadeData
    ''' before the index changes, so the crossfade to the first cue found at 0.01 starts from what
    ''' was on stage. ChangeCuelist is raised even when the file does not exist.
    ''' </summary>
    Public Sub selectCuelist(cuelist As String)
        If My.Computer.FileSystem.FileExists(common.App_Data() & "show\cues\" & cuelist) Then
            For Each a In audioTracks
                a.Pause()
            Next

            transport.startCrossfadeData.Clear()
            groupManager.getLiveData(Me.groups, transport.startCrossfadeData)

            Me.selectedCues.Clear()
            Me.selectedAudio.Clear()

            setIndexByName(cuelist)

            Dim c As New List(Of Cue)

            cues.getCueAtTime(0.01, c)

            If (c.Count > 0) Then
                transport.startCueCrossfade(c(0), True)
            End If

        End If
        RaiseEvent ChangeCuelist(cuelist)
    End Sub

    Public Sub setIndexByName(cuelist As String)
        ' The loop does not stop at a match, so with duplicate paths the last one wins and
        ' onCuelistChange runs once per match; with none, index is unchanged.
        For s = 0 To data.Count - 1
            If data(s).cues.path = cuelist Then
                index = s
                api.onCuelistChange()
            End If
        Next
    End Sub

    Public Sub deleteCuelist(name As String)
        Dim cuelistIndex As Integer

        files.DeleteCuelist(name & ".xml")

        SyncLock cueSyncObject
            For s = 0 To data.Count - 1
                If data(s).cues.path = name & ".xml" Then
                    ClearAudioTracks(data(s).audio)
                    data.RemoveAt(s)
                    cuelistIndex = s
                    Exit For
                End If
            Next
        End SyncLock

        ' Keeps the same cuelist selected when an earlier one is removed, and falls back to the
        ' previous one when the selected one is removed. Example: index 3, deleting position 1
        ' gives index 2; deleting selected position 0 sets index 0 again on the next cuelist.
        If index = cuelistIndex Then
            If cuelistIndex > 0 Then
                index = index - 1
            Else
                index = 0
            End If
        Else
            If index > cuelistIndex Then
                index = index - 1
            End If
        End If

        ' Deleting the last cuelist leaves data empty, so a default one is created before saving.
        If data.Count = 0 Then
            addCuelist()
        End If
        files.save(True, True, True, True, True, "Cuelist Deleted")

    End Sub

    Public Function renameCuelist(source As String, destination As String) As String
        ' Returns an empty string both when nothing needs renaming and on success; otherwise the
        ' validation message or the result from files.renameCuelist.
        If (source = destination) Then Return ""

        Dim ret As String = ""
        If common.IsAlphaNumeric(destination) And destination.Length > 0 Then

            If (destination.Contains("\") Or destination.Contains("/") Or Not (common.FilenameIsOK(destination))) Then
                ret = "Invalid Filename"
            End If
            If (My.Computer.FileSystem.FileExists(common.App_Data() & "show\cues\" & destination & ".xml")) Then
                ret = "A cuelist with this name already exists."
            End If

            If ret = "" Then
                SyncLock cueSyncObject
                    For f = 0 To data.Count - 1
                        If data(f).cues.path = source & ".xml" Then
                            data(f).cues.path = destination & ".xml"
                            ret = Me.files.renameCuelist(source, destination)
                            Exit For
                        End If
                    Next
                End SyncLock
                ' Undo history is cleared after the path change, then the show is saved.
                Me.files.clearUndo()
                Me.files.save(True, True, True, True, True, "Cuelist Renamed")
            End If
        Else
            ret = "Cuelist names may only contain letters, numbers, and the following characters _ , ( ) ^ + = # $ % @ ! ;"
        End If

        Return ret
    End Function

    Public Sub importCuelist(path As String)
        ' Builds a free name by stripping the four-character extension and any trailing digits,
        ' then appending the next number. Example: Show.xml exists, last character w is not
        ' numeric, so Show2.xml; if that exists too, 2 is read, the digit is stripped and
        ' Show3.xml is tried.
        Dim name As String = (common.App_Data & "show\cues\" & IO.Path.GetFileName(path))

        While My.Computer.FileSystem.FileExists(name)
            name = name.Substring(0, name.Length - 4) 'strip .xml (or .show)
            Dim hasNumber As Boolean = False
            Dim currentNum As Integer = 1
            Dim charIndex As Integer = 1
            While Not hasNumber
                charIndex += 1
                Dim s As String = name.Substring(name.Length - (charIndex - 1), charIndex - 1)
                If (IsNumeric(s)) Then
                    currentNum = CInt(s)
                Else
                    Exit While
                End If
            End While

            If (charIndex > 2) Then name = name.Substring(0, name.Length - (charIndex - 2)) 'Strip out numbers at end of file name

            currentNum += 1
            name &= currentNum & ".xml"
        End While
        My.Computer.FileSystem.CopyFile(path, name, False)

        ' getNewCuelists registers the copied file and leaves it as the current cuelist before
        ' snapshots are rebuilt and the import is saved.
        getNewCuelists()
        cueManager.updateSnapshots(Nothing, False, True, True, False)
        RaiseEvent CuelistAdded()
        files.save(True, True, True, True, True, "Import Cuelist")
    End Sub

    Public Sub clearShow()
        Me.files.SetProjectPath("")
        ' The cue tree cleared here belongs to the current cuelist; clearCuelists then discards
        ' all cuelists and saves, and the show is saved again under New Show.
        Me.cues.removeChildren()
        Me.groups.removeChildren()
        Me.palettes.clearPalettes()
        clearCuelists()
        files.save(True, True, True, True, True, "New Show")
    End Sub

    Public Sub clearSubmasters()
        SyncLock subSyncObject
            For i = 0 To submasters.Count - 1
                submasters(i).clear()
            Next
        End SyncLock
    End Sub

    Public Function getSubmasterCount() As Integer
        Dim c As Integer
        SyncLock subSyncObject
            c = submasters.Count
        End SyncLock
        Return c
    End Function

    Public Function getSubmaster(index As Integer) As Submaster
        Dim s As Submaster
        SyncLock subSyncObject
            s = submasters(index)
        End SyncLock
        Return s
    End Function

    Public Sub addSubmaster(s As Submaster)
        SyncLock subSyncObject
            submasters.Add(s)
        End SyncLock
    End Sub

    Public Sub haltAllThreads()
        ' The half-second sleep delays the caller after raising the flag, giving any loop that
        ' checks haltThreads a chance to see it first.
        haltThreads = True
        Threading.Thread.Sleep(500)
    End Sub

    Public Sub startAllThreads()
        haltThreads = False
    End Sub

    ''' <summary>
    ''' Gathers the group IDs of every shortcut with this number, replaces or extends the selection,
    ''' skips IDs with no matching group and never adds a group twice. GroupSelectionChanged is
    ''' raised even when no shortcut matched, which leaves an empty selection unless adding.
    ''' </summary>
    Public Sub SelectGroupShortcut(index As Integer, addToSelection As Boolean)
        Dim guidlist As New List(Of Guid)
        For Each a In groupShortcuts
            If index = a.index Then
                For Each b In a.groups
                    guidlist.Add(New Guid(b.ToString))
                Next
            End If
        Next
        If Not addToSelection Then selectedGroups.Clear()

        For Each s In guidlist
            Dim g As Group = groups.findByID(s)
            If g IsNot Nothing AndAlso Not selectedGroups.Contains(g) Then selectedGroups.Add(g)
        Next

        RaiseEvent GroupSelectionChanged()
    End Sub

    Public Sub UpdateGroupShortcut(index As Integer)
        ' Only Yes overwrites; No and Cancel both leave the shortcuts untouched. The IDs are
        ' copied from the current group selection, every existing entry with this number is
        ' replaced, and a new entry is added when none exists.
        If MsgBox("Are you sure you want to overwrite Group Shortcut " & index & "?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            Dim guidlist As New List(Of Guid)
            For Each s In Me.selectedGroups
                guidlist.Add(New Guid(s.getID.ToString))
            Next

            Dim found As Boolean = False
            For i = 0 To groupShortcuts.Count - 1
                If groupShortcuts(i).index = index Then
                    Dim g As groupShortcut = groupShortcuts(i)
                    g.groups = guidlist
                    groupShortcuts(i) = g
                    found = True
                End If
            Next

            If Not found Then
                Dim g As New groupShortcut
                g.index = index
                g.groups = guidlist
                Me.groupShortcuts.Add(g)
            End If
            files.saveGroups("Group Shortcut Changed", False)
        End If
    End Sub

    Public Sub LoadBindings()
        ' Existing containers are disposed before reloading, and enabled maps whose file is
        ' missing under App_Data are skipped; loadNodes receives the path relative to App_Data.
        For Each n In bindingContainers
            n.Dispose()
        Next
        bindingContainers.Clear()

        For Each s In settings.enabledBindingMaps
            Dim path As String = "Bindings\" & s & ".xml"
            If My.Computer.FileSystem.FileExists(common.App_Data() & path) Then
                Dim b As New BindingNodeContainer
                b.loadNodes(path)
                bindingContainers.Add(b)
            End If
        Next
    End Sub
End Class
