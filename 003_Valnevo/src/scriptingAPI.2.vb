Public Class scriptingAPI
    Private showManager As showData
    ''' <summary>
    ''' addons holds every loaded add-on. Each on* list holds the add-ons registered for that event,
    ''' and clearAddons empties all of them together.
    ''' </summary>
    Public addons As New List(Of addon)
    Public onInitializeAddons As New List(Of addon)
    Public onEditAddons As New List(Of addon)
    Public onExecuteAddons As New List(Of addon)
    Public onExecuteAsyncAddons As New List(Of addon)
    Public onStartupAddons As New List(Of addon)
    Public onStartupAsyncAddons As New List(Of addon)
    Public onShutdownAddons As New List(Of addon)
    Public onPlaybackStartAddons As New List(Of addon)
    Public onPlaybackStopAddons As New List(Of addon)
    Public onFrameChangeAddons As New List(Of addon)
    Public onCuelistChangeAddons As New List(Of addon)
    Public onShowLoadedAddons As New List(Of addon)

    Public groups As groupWrapper
    Public cues As cueWrapper
    Public output As outputWrapper
    Public submasters As submasterWrapper

    Public Enum attributeTypes
        intensity
        pan
        tilt
        colorRed
        colorGreen
        colorBlue
        colorWheel_Secondary
        strobe
        gobo
        gobo_Rotate
        gobo_Secondary
        prism
        prism_Rotate
        focus
        beam
        zoom
        iris
        frost
        shutter
        pan_Tilt_Speed
        lamp
        macro
        control
    End Enum

    Sub New(ByVal sm As showData)
        showManager = sm
        groups = New groupWrapper(sm)
        cues = New cueWrapper(sm)
        output = New outputWrapper(sm)
        submasters = New submasterWrapper(sm)
        ' The wrappers are assigned before add-ons load, so add-ons constructed with Me can
        ' already reach them.
        loadAddons()
    End Sub

    '****************************
    '  Scripting Interface    '
    '****************************

    'Set the current time pointer
    Public Sub setTime(ByVal time As Double)
        ' Raises timeChanged with scrubbing False, fromEvent True and force True. The value is
        ' passed through without beat scaling.
        RaiseEvent timeChanged(time, False, True, True)
    End Sub

    'Get the current time pointer
    Public Function getTime() As Double
        If showManager.cues.beatsEnabled Then
            ' When beats are enabled, time is reported doubled. For example, an internal time of
            ' 4.0 is returned as 8.0.
            Return timeHandler.time * 2.0
        Else
            Return timeHandler.time
        End If
    End Function

    'Get the current BPM
    Public Function getBPM() As Double
        Return showManager.cues.BPM
    End Function

    'Set the current BPM
    Public Sub setBPM(ByVal bpm As Double)
        showManager.cues.BPM = bpm
    End Sub

    'Suspend excecution for a given amount of time
    Public Sub wait(ByVal seconds As Double)
        ' Blocks the calling thread, and CInt rounds to whole milliseconds. For example, 0.25
        ' gives 250 ms.
        Threading.Thread.Sleep(CInt(seconds * 1000.0))
    End Sub

    'Check to see if the playback is running
    Public Function isPlaying() As Boolean
        If timeHandler.state = timeHandler.playState.Playing Then
            Return True
        Else
            Return False
        End If
    End Function

    'Start playback
    Public Sub startPlayback()
        ' Transport actions are only raised as events, and the subscribers carry them out.
        RaiseEvent transportControls(cueControls.buttonType.PlayButton)
    End Sub

    'Stop playback
    Public Sub stopPlayback()
        RaiseEvent transportControls(cueControls.buttonType.PauseButton)
    End Sub

    'Reverse playback
    Public Sub reversePlayback()
        RaiseEvent transportControls(cueControls.buttonType.ReverseButton)
    End Sub

    'Move to next cue
    Public Sub nextCue()
        RaiseEvent transportControls(cueControls.buttonType.NextCue)
    End Sub

    'Move to previous cue
    Public Sub previousCue()
        RaiseEvent transportControls(cueControls.buttonType.PreviousCue)
    End Sub
    Public Event timeChanged(ByVal time As Double, ByVal scrubbing As Boolean, ByVal fromEvent As Boolean, ByVal force As Boolean)
    Public Event transportControls(ByVal b As cueControls.buttonType)

    '****************************
    '   Addon Management    '
    '****************************
    'Clear addons
    Private Sub clearAddons()
        addons.Clear()
        onInitializeAddons.Clear()
        onEditAddons.Clear()
        onExecuteAddons.Clear()
        onExecuteAsyncAddons.Clear()
        onStartupAddons.Clear()
        onStartupAsyncAddons.Clear()
        onShutdownAddons.Clear()
        onPlaybackStartAddons.Clear()
        onPlaybackStopAddons.Clear()
        onFrameChangeAddons.Clear()
        onCuelistChangeAddons.Clear()
        onShowLoadedAddons.Clear()
    End Sub

    'Load addons from file path
    Public Sub loadAddons()
        'Clear the lists
        clearAddons()

        'Check to see if any built-in addons need to be moved to the app data directory
        If Not My.Computer.FileSystem.DirectoryExists(common.App_Data() + "Addons\") Then
            'Folder does not exist, move built-in addons here
            My.Computer.FileSystem.CopyDirectory(common.App_Path() + "Addons\", common.App_Data() + "Addons\")
        End If

        'Search for addons
        Dim addonLoc As Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetDirectories(common.App_Data() + "Addons\")
        Dim enabledAddons As List(Of String) = showManager.settings.getEnabledAddons()
        For i As Integer = 0 To addonLoc.Count - 1
            ' Only subfolders that contain base.py are treated as add-ons.
            If My.Computer.FileSystem.FileExists(addonLoc(i) + "\base.py") Then
                ' Each add-on loads inside its own Try, so a failing script is logged and the rest
                ' still load.
                Try
                    'Load this addon
                    Dim a As addon = New addon(addonLoc(i) + "\base.py", Me)
                    addons.Add(a)

                    'Enable this addon if it was previously enabled
                    If enabledAddons.Contains(a.addonEntryPath) Then
                        a.addonEnabled = True
                    End If
                Catch ex As Exception
                    log.logError(ex.Message, ex.StackTrace)
                End Try
            End If
        Next
    End Sub

    Public Sub updateEnabledAddons()
        Dim enabledAddons As List(Of String) = showManager.settings.getEnabledAddons()

        'Loop through all addons to find which should be enabled
        For i As Integer = 0 To addons.Count - 1
            ' This only turns add-ons on. Add-ons missing from the list keep whatever state they
            ' had.
            If enabledAddons.Contains(addons(i).addonEntryPath) Then
                addons(i).addonEnabled = True
            End If
        Next
    End Sub

    'Calls internal script named on all enabled handlers
    Public Sub executeScript(ByVal name As String)
        'Call execute handlers
        For Each a In onExecuteAddons
            ' Only the first matching add-on that can execute runs, then the loop stops.
            If a.addonName = name AndAlso a.canExecute Then
                a.callMethod("onExecute()")
                Exit For
            End If
        Next

        'Call execute async handlers
        For Each a In onExecuteAsyncAddons
            If a.addonName = name Then
                ' Each add-on runs at most one async execute at a time. A request that overlaps a
                ' running one is dropped with a console message.
                If Not a.executeWorker.IsBusy Then
                    a.executeWorker.RunWorkerAsync()
                Else
                    Console.WriteLine("onExecuteAsync could not run: A previous onExecuteAsync is still running.")
                End If
                Exit For
            End If
        Next
    End Sub

    'Calls onEdit for internal script named on all enabled handlers
    Public Sub editScript(ByVal name As String)
        For Each a In onEditAddons
            ' Unlike executeScript, every add-on with a matching name receives onEdit.
            If a.addonName = name Then
                a.callMethod("onEdit()")
            End If
        Next
    End Sub

    'Calls onFrameChange on all enabled handlers
    Public Sub onFrameChange(ByVal time As Double)
        For Each a In onFrameChangeAddons
            ' The time is written into the call text with the invariant culture.
            a.callMethod("onFrameChange(" + time.ToString(System.Globalization.CultureInfo.InvariantCulture) + ")")
        Next
    End Sub

    'Calls onPlaybackStart on all enabled handlers
    Public Sub onPlaybackStart()
        For Each a In onPlaybackStartAddons
            a.callMethod("onPlaybackStart()")
        Next
    End Sub

    'Calls onPlaybackStop on all enabled handlers
    Public Sub onPlaybackStop()
        For Each a In onPlaybackStopAddons
            a.callMethod("onPlaybackStop()")
        Next
    End Sub

    'Calls onStartup on all enabled handlers
    Public Sub onStartup()
        'Call normal startup handlers (can hang up program start)
        For Each a In onStartupAddons
            ' The synchronous handlers all finish before any async startup worker starts.
            a.callMethod("onStartup()")
        Next

        'Call async startup handlers
        For Each a In onStartupAsyncAddons
            ' A worker that is still busy is skipped rather than queued.
            If Not a.onStartupWorker.IsBusy Then
                a.onStartupWorker.RunWorkerAsync()
            Else
                Console.WriteLine("onStartupAsync could not run: A previous onStartupAsync is still running.")
            End If
        Next
    End Sub

    'Calls onShutdown on all enabled handlers
    Public Sub onShutdown()
        'Call shutdown in the reverse order they were called in onStartup
        For i As Integer = onShutdownAddons.Count - 1 To 0 Step -1
            onShutdownAddons(i).callMethod("onShutdown()")

            'Disable this addon to prevent future calls to a disposed module
            onShutdownAddons(i).addonEnabled = False
        Next
    End Sub

    'Calls onShowLoaded on all enabled handlers
    Public Sub onShowLoaded()
        For Each a In onShowLoadedAddons
            a.callMethod("onShowLoaded()")
        Next
    End Sub

    'Calls onCuelistChange on all enabled handlers
    Public Sub onCuelistChange()
        For Each a In onCuelistChangeAddons
            a.callMethod("onCuelistChange()")
        Next
    End Sub
End Class
