''' <summary>
''' Lets Python addons read and drive the show, and calls their lifecycle hooks. The constructor
''' wraps ShowData, then loadAddons copies the bundled Addons folder to app data if it is absent,
''' builds an Addon for each subfolder holding base.py while logging any that throw, and enables
''' those whose entry path is listed in settings. Hooks pass Python call text to callMethod on the
''' addons in the matching list. Async hooks start a worker unless it is busy, and shutdown walks
''' its list in reverse, disabling each addon. Transport methods and setTime only raise events, and
''' getTime doubles TimeHandler.time when beats are enabled.
''' </summary>
Public Class ScriptingAPI
    Dim showManager As ShowData

    Public addons As New List(Of Addon)

    Public onInitializeAddons As New List(Of Addon)
    Public onEditAddons As New List(Of Addon)
    Public onExecuteAddons As New List(Of Addon)
    Public onExecuteAsyncAddons As New List(Of Addon)
    Public onStartupAddons As New List(Of Addon)
    Public onStartupAsyncAddons As New List(Of Addon)
    Public onShutdownAddons As New List(Of Addon)
    Public onPlaybackStartAddons As New List(Of Addon)
    Public onPlaybackStopAddons As New List(Of Addon)
    Public onFrameChangeAddons As New List(Of Addon)
    Public onCuelistChangeAddons As New List(Of Addon)
    Public onShowLoadedAddons As New List(Of Addon)

    Public groups As GroupWrapper
    Public cues As CueWrapper
    Public output As OutputWrapper
    Public submasters As SubmasterWrapper

    Public Sub New(ByVal sm As ShowData)
        Me.showManager = sm

        groups = New GroupWrapper(sm)
        cues = New CueWrapper(sm)
        output = New OutputWrapper(sm)
        submasters = New SubmasterWrapper(sm)

        loadAddons()
    End Sub

    Public Enum attributeTypes
        intensity = 0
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

    Public Sub setTime(time As Double)
        RaiseEvent timeChanged(time, False, True, True)
    End Sub

    Public Function getTime() As Double
        If showManager.cues.beatsEnabled = True Then
            Return TimeHandler.time * 2
        Else
            Return TimeHandler.time
        End If
    End Function

    Public Function getBPM() As Double
        Return showManager.cues.BPM
    End Function

    Public Sub setBPM(bpm As Double)
        showManager.cues.BPM = bpm
    End Sub

    Public Sub wait(seconds As Double)
        System.Threading.Thread.Sleep(CInt(seconds * 1000))
    End Sub

    Public Function isPlaying() As Boolean
        If TimeHandler.state = TimeHandler.playState.Playing Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub startPlayback()
        RaiseEvent transportControls(CueControlsPanel.buttonType.PlayButton)
    End Sub

    Public Sub stopPlayback()
        RaiseEvent transportControls(CueControlsPanel.buttonType.PauseButton)
    End Sub

    Public Sub reversePlayback()
        RaiseEvent transportControls(CueControlsPanel.buttonType.ReverseButton)
    End Sub

    Public Sub nextCue()
        RaiseEvent transportControls(CueControlsPanel.buttonType.NextCue)
    End Sub

    Public Sub previousCue()
        RaiseEvent transportControls(CueControlsPanel.buttonType.PreviousCue)
    End Sub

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

    Public Sub loadAddons()
        clearAddons()

        If My.Computer.FileSystem.DirectoryExists(Common.App_Data() & "addons\") = False Then
            My.Computer.FileSystem.CopyDirectory(Common.App_Path() & "Addons\", Common.App_Data() & "addons\")
        End If
        Dim addonFolders As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        addonFolders = My.Computer.FileSystem.GetDirectories(Common.App_Data() & "addons\")
        Dim enabledAddons As List(Of String) = showManager.settings.getEnabledAddons()
        For i = 0 To addonFolders.Count - 1
            If My.Computer.FileSystem.FileExists(addonFolders(i) & "\base.py") Then
                Try
                    Dim newAddon As New Addon(addonFolders(i) & "\base.py", Me)
                    addons.Add(newAddon)
                    If enabledAddons.Contains(newAddon.addonEntryPath) Then newAddon.addonEnabled = True
                Catch ex As Exception
                    Log.logError(ex.Message, ex.StackTrace)
                End Try
            End If
        Next
    End Sub

    Public Sub updateEnabledAddons()
        Dim enabledAddons As List(Of String) = showManager.settings.getEnabledAddons()
        For i = 0 To addons.Count - 1
            If enabledAddons.Contains(addons(i).addonEntryPath) Then
                addons(i).addonEnabled = True
            End If
        Next
    End Sub

    Public Sub executeScript(ByVal name As String)
        For Each a In onExecuteAddons
            If a.addonName = name AndAlso a.canExecute = True Then
                a.callMethod("onExecute()")
                Exit For
            End If
        Next

        For Each a In onExecuteAsyncAddons
            If a.addonName = name Then
                If a.executeWorker.IsBusy = False Then
                    a.executeWorker.RunWorkerAsync()
                Else
                    System.Console.WriteLine("onExecuteAsync could not run: A previous onExecuteAsync is still running.")
                End If
                Exit For
            End If
        Next
    End Sub

    Public Sub editScript(ByVal name As String)
        For Each a In onEditAddons
            If a.addonName = name Then
                a.callMethod("onEdit()")
            End If
        Next
    End Sub

    Public Sub onFrameChange(ByVal time As Double)
        For Each a In onFrameChangeAddons
            a.callMethod("onFrameChange(" & time.ToString("R", System.Globalization.CultureInfo.InvariantCulture) & ")")
        Next
    End Sub

    Public Sub onPlaybackStart()
        For Each a In onPlaybackStartAddons
            a.callMethod("onPlaybackStart()")
        Next
    End Sub

    Public Sub onPlaybackStop()
        For Each a In onPlaybackStopAddons
            a.callMethod("onPlaybackStop()")
        Next
    End Sub

    Public Sub onStartup()
        For Each a In onStartupAddons
            a.callMethod("onStartup()")
        Next

        For Each a In onStartupAsyncAddons
            If a.onStartupWorker.IsBusy = False Then
                a.onStartupWorker.RunWorkerAsync()
            Else
                System.Console.WriteLine("onStartupAsync could not run: A previous onStartupAsync is still running.")
            End If
        Next
    End Sub

    Public Sub onShutdown()
        'shutdown in reverse order
        For i = onShutdownAddons.Count - 1 To 0 Step -1
            onShutdownAddons(i).callMethod("onShutdown()")
            onShutdownAddons(i).addonEnabled = False
        Next
    End Sub

    Public Sub onShowLoaded()
        For Each a In onShowLoadedAddons
            a.callMethod("onShowLoaded()")
        Next
    End Sub

    Public Sub onCuelistChange()
        For Each a In onCuelistChangeAddons
            a.callMethod("onCuelistChange()")
        Next
    End Sub

    Public Event timeChanged(ByVal time As Double, ByVal scrubbing As Boolean, ByVal fromEvent As Boolean, ByVal force As Boolean)
    Public Event transportControls(ByVal b As CueControlsPanel.buttonType)
End Class
