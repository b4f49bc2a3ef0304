' Holds one open show: its cuelists, the selected cues, groups and audio, and the submasters, and
' relays timing and transport events raised by the scripting API. Each cuelist is a
' cueDataContainer in data, and the index property picks the current one, which the cues, markers
' and audioTracks properties read through. Loading, adding and importing all follow the same
' order: append an empty container, point index at it, then call files.LoadCues with the XML file
' name from the App_Data Show\Cues folder. Changing index pauses the old cuelist's audio and
' clears the cue selection while the groups are thread-locked. Most cuelist edits end with
' files.save and raise CuelistAdded or ChangeCuelist.
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Management.Instrumentation
Imports System.Threading.Thread
Imports [event] = System.EventArgs
Imports Microsoft.Scripting.Hosting
Imports MidiShowControl

Public Class showData

    ''' <summary>
    ''' Backing value for index; it is read without a lock, and only the index setter writes it.
    ''' </summary>
    Private indexVal As Integer 'the index of the selected cue in the cues list

    Public WithEvents cueManager As New CueManagement(Me)
    Public WithEvents transport As New transportControls(Me)
    Public groupManager As New groupManagement(Me)
    Private cuelistData As New List(Of cueDataContainer)
    Public Effects As New effectContainer(Me)
    Public groups As New group("Full Rig", Effects)
    Public settings As New systemSettings(True)
    Public transitions As New transition(Me)
    Public palettes As New paletteManager(Me)
    Private submasters As New List(Of submaster)
    Public msc As New MidiShowControl.MSC
    Public api As New scriptingAPI(Me)
    Public outputData As output
    ''' <summary>
    ''' Field initializers run in declaration order, so settings is already built when its audio
    ''' input values are read here.
    ''' </summary>
    Public AudioIn As New AudioInput(settings.AudioInputPort, settings.audioInput)
    ''' <summary>
    ''' haltAllThreads sets this flag and startAllThreads clears it.
    ''' </summary>
    Public haltThreads As Boolean = False 'Used to stop background threads when exiting the application
    Private selGroups As New List(Of group) 'the selected groups
    Public isInitializing As Boolean = True 'whether the show is loading

    ''' <summary>
    ''' Each accessor locks the list instance it currently holds, not cueSyncObject. The setter
    ''' therefore swaps in the new list while holding the lock on the old one.
    ''' </summary>
    Public Property data() As List(Of cueDataContainer)
        Get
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
    Private selCues As New List(Of cue) 'the selected cues
    Private selAudio As New List(Of AudioProvider)
    Public groupShortcuts As New List(Of groupShortcut)
    ''' <summary>
    ''' Guards looping over and indexing into data in most cuelist methods below. Monitor locks are
    ''' re-entrant, so addCuelist can take it again from inside clearCuelists on the same thread.
    ''' </summary>
    Private cueSyncObject As New Object
    Private groupSyncObject As New Object

    Public Property selectedGroups As List(Of group)
        Get
            SyncLock selGroups
                Return selGroups
            End SyncLock
        End Get
        Set(value As List(Of group))
            SyncLock selGroups
                selGroups = value
            End SyncLock
        End Set
    End Property

    Public Property selectedCues As List(Of cue)
        Get
            SyncLock selCues
                Return selCues
            End SyncLock
        End Get
        Set(value As List(Of cue))
            SyncLock selCues
                selCues = value
            End SyncLock
        End Set
    End Property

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

    Public files As fileIO

    Public Event TimeChanged(time As Double, scrubbing As Boolean, fromEvent As Boolean, force As Boolean)
    Public Event ChangeCuelist(name As String)
    Public Event CuelistAdded()
    Public Event GroupSelectionChanged()
    Public Event transportControls(b As cueControls.buttonType)
    Public Event addNewCue(name As String, time As Double, parent As cue, rebuildTracking As Boolean)

    ''' <summary>
    ''' Ties a keyboard key to a set of groups, stored by Guid rather than by reference.
    ''' </summary>
    Public Structure groupShortcut
        Public key As Keys
        Public groups As List(Of Guid)
    End Structure

    ''' <summary>
    ''' The fileIO is given a back reference to this show before anything loads, and two api events
    ''' are forwarded as this class's own events.
    ''' </summary>
    Sub New(ByVal f As fileIO)
        files = f
        files.showManager = Me

        AddHandler api.timeChanged, AddressOf changeTime
        AddHandler api.transportControls, AddressOf handleTransportControls
    End Sub

    Private Sub changeTime(time As Double, scrubbing As Boolean, fromEvent As Boolean, force As Boolean)
        RaiseEvent TimeChanged(time, scrubbing, fromEvent, force)
    End Sub

    Private Sub handleTransportControls(b As cueControls.buttonType)
        RaiseEvent transportControls(b)
    End Sub

    ''' <summary>
    ''' Only raises addNewCue; whichever handler receives it creates the cue.
    ''' </summary>
    Public Sub addCue(name As String, time As Double, parent As cue, rebuildTracking As Boolean)
        RaiseEvent addNewCue(name, time, parent, rebuildTracking)
    End Sub

    Public Sub changeGroupSelection()
        RaiseEvent GroupSelectionChanged()
    End Sub

    ''' <summary>
    ''' Paths come from every cuelist, not just the current one, and duplicates are kept.
    ''' </summary>
    Public Function getAllAudioFiles() As List(Of String)
        Dim outList As New List(Of String)
        SyncLock cueSyncObject
            For Each c In data
                For Each t In c.audio
                    outList.Add(t.filePath)
                Next
            Next
        End SyncLock
        Return outList
    End Function

    Public Function getAllEffectFiles() As List(Of String)
        Dim outList As New List(Of String)
        SyncLock cueSyncObject
            For Each c In data
                c.cues.getAllEffects(outList)
            Next
        End SyncLock
        Return outList
    End Function

    ''' <summary>
    ''' Walks only the bottom-most children of the root "Full Rig" group. Groups without a profile
    ''' are skipped, and each profile path is added once.
    ''' </summary>
    Public Function getAllProfileFiles() As List(Of String)
        Dim allGroups As New List(Of group)
        groups.getBottomMostChildren(allGroups)
        Dim outList As New List(Of String)
        For Each g In allGroups
            Dim p = g.getProfile
            If Not IsNothing(p) AndAlso Not outList.Contains(p.getPath) Then
                outList.Add(p.getPath)
            End If
        Next
        Return outList
    End Function

    ''' <summary>
    ''' Returns the stored file name, such as "Cues.xml", and throws for an index outside data.
    ''' </summary>
    Public Function getCuelistName(index As Integer) As String
        SyncLock cueSyncObject
            Return data(index).cues.path
        End SyncLock
    End Function

    'Goes through the show/cues directory and adds any new XML files found to the sequence
    Public Sub getNewCuelists()
        ' File names are compared with each container's cues.path; newList is True when the file
        ' is already loaded. Example: the folder holds Cues.xml and Act2.xml and data holds only
        ' Cues.xml, so one container is appended, index becomes 1, and LoadCues("Act2.xml") runs.
        Dim cueFiles = My.Computer.FileSystem.GetFiles( _
            common.App_Data() & "Show\Cues\", _
            Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
        SyncLock cueSyncObject
            For f = 0 To cueFiles.Count - 1
                Dim newList As Boolean = False
                For r = 0 To data.Count - 1
                    If data(r).cues.path = System.IO.Path.GetFileName(cueFiles(f)) Then
                        newList = True
                        Exit For
                    End If
                Next
                If Not newList Then
                    data.Add(New cueDataContainer(New cue("Timeline"), New List(Of commandMarker), New List(Of AudioProvider)))
                    index = data.Count - 1
                    files.LoadCues(System.IO.Path.GetFileName(cueFiles(f)), "")
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unlike audioTracks, this throws when index is past the end of data.
    ''' </summary>
    Public ReadOnly Property cues() As cue
        Get
            SyncLock cueSyncObject
                Return data(index).cues
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' When index is out of range, a fresh empty list comes back, so clearing or adding to it
    ''' changes nothing in the show.
    ''' </summary>
    Public ReadOnly Property audioTracks() As List(Of AudioProvider)
        Get
            SyncLock cueSyncObject
                If index < data.Count Then
                    Return data(index).audio
                End If
                Return New List(Of AudioProvider)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property markers() As List(Of commandMarker)
        Get
            SyncLock cueSyncObject
                Return data(index).markers
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The setter does not check bounds. It pauses the tracks of the old cuelist, because
    ''' audioTracks still reads the old indexVal at that point. It then yields until the groups
    ''' allow a new lock, takes that lock, swaps the index, clears the cue selection and releases
    ''' the lock with -1.
    ''' </summary>
    Public Property index() As Integer
        Get
            Return indexVal
        End Get
        Set(ByVal value As Integer)
            If data.Count > 0 Then
                For Each trk In audioTracks
                    trk.Pause()
                Next
            End If
            While Not groups.isThreadValid
                Yield()
            End While
            groups.setThreadLock(Thread.CurrentThread.ManagedThreadId) 'stops groups from updating until new cue is loaded
            indexVal = value
            selectedCues.Clear()
            groups.setThreadLock(-1)
        End Set
    End Property

    Public Sub loadShow()
        ' Setting index before data is cleared pauses the audio of whichever cuelist was current.
        index = 0

        data.Clear()
        selectedGroups.Clear()
        selectedCues.Clear()

        Dim cueFiles = My.Computer.FileSystem.GetFiles(common.App_Data() & "show\cues\", Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
        SyncLock cueSyncObject
            If cueFiles.Count > 0 Then
                For i = 0 To cueFiles.Count - 1
                    data.Add(New cueDataContainer(New cue("Timeline"), New List(Of commandMarker), New List(Of AudioProvider)))
                    index = i
                    ' The file name is the last segment of the path split on backslashes. Its
                    ' position comes from the first file's depth, which holds because every file
                    ' is in the same folder. For example, "C:\A\show\cues\x.xml" splits into 5
                    ' parts, and segment 4 is "x.xml".
                    files.LoadCues(cueFiles(i).Split("\")(cueFiles(0).Split("\").Length - 1), "")
                Next
            Else
                ' With no XML files, one default container is loaded from "Cues.xml", so data is
                ' never left empty.
                data.Add(New cueDataContainer(New cue("Timeline"), New List(Of commandMarker), New List(Of AudioProvider)))
                index = 0
                files.LoadCues("Cues.xml", "")
            End If
        End SyncLock
        index = 0
        ' After an upgraded show loads, a backup is saved and the user is told the running
        ' version, formatted as Major.Minor.Build.Revision. The message is owned by a TopMost form
        ' so it appears in front of other windows.
        If files.ShowUpdated Then
            files.SaveBackup()
            Dim s = String.Format("{0}.{1}.{2}.{3}", _
                My.Application.Info.Version.Major, _
                My.Application.Info.Version.Minor, _
                My.Application.Info.Version.Build, _
                My.Application.Info.Version.Revision)
            Dim f As New Form
            f.TopMost = True
            MessageBox.Show(f, "This show was out of date and has been updated to work with Valnevo " + s + ". These changes have not yet been saved to the original *.show file.")
            f.Dispose()
            files.ShowUpdated = False
        End If
    End Sub


    Public Sub addCuelist()
        addCuelist("Cues")
    End Sub
    ''' <summary>
    ''' The name is cleaned of illegal XML characters first. A name with a slash or backslash, or
    ''' one that fails FilenameIsOK, only shows a message; nothing is added or saved.
    ''' </summary>
    Public Sub addCuelist(ByVal name As String)
        name = common.RemoveIllegalXMLCharacters(name)
        If name.Contains("\") Or name.Contains("/") Or Not common.FilenameIsOK(name) Then
            MsgBox("Invalid Filename")
        Else
            Dim newCue As New cueDataContainer(New cue("Timeline"), New List(Of commandMarker), New List(Of AudioProvider))
            SyncLock cueSyncObject
                data.Add(newCue)
                index = data.Count - 1
                files.LoadCues(name + ".xml", "")
                newCue.cues.rebuilding = True
            End SyncLock
            cueManager.updateSnapshots(cues, True, True, True, False)
            files.save(True, True, True, True, True, "New Cuelist") 'save the show
            RaiseEvent CuelistAdded()
        End If
    End Sub

    ''' <summary>
    ''' The files are cleared first, then data, and the default "Cues" cuelist is added back so at
    ''' least one cuelist exists before the save.
    ''' </summary>
    Public Sub clearCuelists()
        files.clearCuelists()
        SyncLock cueSyncObject
            data.Clear()
            addCuelist()
        End SyncLock
        files.save(True, True, True, True, True, "Cleared Cuelists")
    End Sub

    ''' <summary>
    ''' Disposes and empties only the current cuelist's tracks.
    ''' </summary>
    Public Sub ClearAudioTracks()
        For Each trk In audioTracks
            trk.Dispose()
        Next

        audioTracks.Clear()
    End Sub

    ''' <summary>
    ''' Walks cuelistData directly, without cueSyncObject, disposing every cuelist's tracks.
    ''' </summary>
    Public Sub ClearShowAudioTracks()
        For Each c In cuelistData
            For Each a In c.audio
                a.Dispose()
            Next
            c.audio.Clear()
        Next

        audioTracks.Clear()
    End Sub

    Public Function getCuelistCount() As Integer
        Return data.Count
    End Function


    ''' <summary>
    ''' Reorders data to match files, whose names lack ".xml" and are compared case-insensitively.
    ''' An entry that does not match is moved to the end and i does not advance. Example: data [B,
    ''' A] with files [A, B] becomes [A, B], then both match and the loop ends at i = 2. index is
    ''' not adjusted.
    ''' </summary>
    Public Sub sortCuelists(ByVal files As List(Of String))
        SyncLock cueSyncObject
            Dim i As Integer
            While i < files.Count
                If Not data(i).cues.path.ToLower = files(i).ToLower + ".xml" Then
                    Dim tmp = data(i)
                    data.RemoveAt(i)
                    data.Add(tmp)
                Else
                    i = i + 1
                End If
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only acts when the XML file exists. It pauses audio, captures the live group output as the
    ''' crossfade start, switches cuelists and crossfades to the cue found at 0.01 s. ChangeCuelist
    ''' is raised even when the file is missing.
    ''' </summary>
    Public Sub selectCuelist(ByVal cuelist As String)
        If My.Computer.FileSystem.FileExists(common.App_Data() & "show\cues\" & cuelist) Then
            For Each trk In audioTracks
                trk.Pause()
            Next
            transport.startCrossfadeData.Clear()
            groupManager.getLiveData(groups, transport.startCrossfadeData)
            selectedCues.Clear()
            selectedAudio.Clear()
            setIndexByName(cuelist)
            Dim selCue As New List(Of cue)
            cues.getCueAtTime(0.01, selCue)
            If selCue.Count > 0 Then
                transport.startCueCrossfade(selCue(0), True)
            End If
        End If
        RaiseEvent ChangeCuelist(cuelist)
    End Sub

    ''' <summary>
    ''' The loop has no Exit For, so a matching name sets index and notifies the api each time it
    ''' matches. With no match, index is unchanged.
    ''' </summary>
    Public Sub setIndexByName(ByVal cuelist As String)
        For i = 0 To data.Count - 1
            If data(i).cues.path = cuelist Then
                index = i
                api.onCuelistChange()
            End If
        Next
    End Sub

    Public Sub deleteCuelist(ByVal name As String)
        files.DeleteCuelist(name + ".xml")

        Dim removeIndex As Integer
        SyncLock cueSyncObject
            For i = 0 To data.Count - 1
                If data(i).cues.path = name + ".xml" Then
                    data.RemoveAt(i)
                    removeIndex = i
                    Exit For
                End If
            Next
        End SyncLock
        ' Keeps index on the same cuelist where possible. Deleting the current one moves back one
        ' unless it is first, and deleting an earlier one shifts down: index 2 with entry 0
        ' removed becomes 1. If no name matched, removeIndex stays 0.
        If index = removeIndex Then
            If removeIndex > 0 Then
                index = index - 1
            End If
        Else
            If index > removeIndex Then
                index = index - 1
            End If
        End If

        If data.Count = 0 Then
            addCuelist()
        End If

        files.save(True, True, True, True, True, "Cuelist Deleted")
    End Sub

    ''' <summary>
    ''' Only the stored path string changes; undo history is cleared before the save.
    ''' </summary>
    Public Sub renameCuelist(ByVal source As String, ByVal destination As String)
        SyncLock cueSyncObject
            For i = 0 To data.Count - 1
                If data(i).cues.path = source Then
                    data(i).cues.path = destination
                    Exit For
                End If
            Next
        End SyncLock
        files.clearUndo()
        files.save(True, True, True, True, True, "Cuelist Renamed")
    End Sub

    Public Sub importCuelist(ByVal path As String)
        Dim newPath As String = common.App_Data() & "Show\Cues\" & System.IO.Path.GetFileName(path)
        ' Picks a free name by bumping a trailing number. For an existing Act.xml, "t" is not
        ' numeric, so the name becomes Act2.xml. If Act2.xml also exists, "2" is read, then "t2"
        ' fails, the "2" is cut off and the name becomes Act3.xml.
        While My.Computer.FileSystem.FileExists(newPath)
            newPath = newPath.Substring(0, newPath.Length - 4)
            Dim i As Integer = 1
            Dim n As Integer = 1
            Dim s As String
            Do
                i = i + 1
                s = newPath.Substring(newPath.Length - (i - 1), i - 1)
                If IsNumeric(s) Then
                    n = CInt(s)
                Else
                    If i > 2 Then
                        newPath = newPath.Substring(0, newPath.Length - (i - 2))
                    End If

                    Exit Do
                End If
            Loop
            n = n + 1
            newPath = newPath & n & ".xml"
        End While
        ' Copies without overwriting; getNewCuelists then loads the new file because its name is
        ' not in data yet.
        My.Computer.FileSystem.CopyFile(path, newPath, False)
        getNewCuelists()
        cueManager.updateSnapshots(Nothing, False, True, True, False)
        RaiseEvent CuelistAdded()
        files.save(True, True, True, True, True, "Import Cuelist")
    End Sub

    ''' <summary>
    ''' clearCuelists already saves once, so this path saves twice.
    ''' </summary>
    Public Sub clearShow()
        files.SetProjectPath("")
        cues.removeChildren()
        groups.removeChildren()
        palettes.clearPalettes()
        clearCuelists()
        files.save(True, True, True, True, True, "New Show")
    End Sub

    'used to lock up so something in the thread doesn't access another arraylist while this is working
    Private subSyncObject As New Object

    ''' <summary>
    ''' Each submaster is cleared in place; the list itself keeps all its entries.
    ''' </summary>
    Public Sub clearSubmasters()
        SyncLock subSyncObject
            For s = 0 To submasters.Count - 1
                submasters(s).clear()
            Next
        End SyncLock
    End Sub

    Public Function getSubmasterCount() As Integer
        SyncLock subSyncObject
            Return submasters.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Throws for an index outside the submaster list.
    ''' </summary>
    Public Function getSubmaster(ByVal index As Integer) As submaster
        SyncLock subSyncObject
            Return submasters(index)
        End SyncLock
    End Function

    Public Sub addSubmaster(ByVal s As submaster)
        SyncLock subSyncObject
            submasters.Add(s)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The 500 ms sleep gives background threads time to see haltThreads before the caller
    ''' continues.
    ''' </summary>
    Public Sub haltAllThreads()
        haltThreads = True
        Thread.Sleep(500)
    End Sub

    Public Sub startAllThreads()
        haltThreads = False
    End Sub
End Class
