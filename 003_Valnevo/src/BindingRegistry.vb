''' <summary>
''' Global lists of all registered Bindables and of the device sources that own them.
''' </summary>
Module BindingRegistry
  ''' <summary>
  ''' The BindingRegistry class holds the complete list of all available Bindables.
  ''' </summary>
  ''' <remarks></remarks>
  Public bindableObjects As List(Of Bindable) = New List(Of Bindable)
  Public bindingSources As List(Of BindingSource) = New List(Of BindingSource)

  ''' <summary>
  ''' Initialized and registers all available devices.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub RegisterDevices(settings As SystemSettings)
    Dim deviceNames As List(Of String)

    ' Sources are unregistered before the list is cleared, so their Bindables leave the registry
    ' and their devices close.
    For Each source In bindingSources
      source.Unregister()
    Next

    bindingSources.Clear()

    ' register midi input and output
    deviceNames = MIDIInput.GetMidiInputDevices
    ' The position i in the enumerated device list is the device id passed to the source. Only
    ' devices named in settings are opened.
    For i = 0 To deviceNames.Count - 1
      If settings.midiBindingIn.Contains(deviceNames(i)) Then
        bindingSources.Add(New MIDIBindingSource(BindingSource.SourceTypes.Input, deviceNames(i), i))
      End If
    Next

    deviceNames = MIDIOutput.GetMidiOutputDevices
    For i = 0 To deviceNames.Count - 1
      If settings.midiBindingOut.Contains(deviceNames(i)) Then
        bindingSources.Add(New MIDIBindingSource(BindingSource.SourceTypes.Output, deviceNames(i), i))
      End If
    Next

  End Sub

  ''' <summary>
  ''' Registers the given bindable object.
  ''' </summary>
  ''' <param name="obj">The object that should be registered.</param>
  ''' <remarks></remarks>
  Public Sub RegisterObject(obj As Bindable)
    ' Duplicate paths are ignored, and the first registration wins.
    If IsNothing(FindBindableById(obj.BindingPath)) Then
      bindableObjects.Add(obj)
    End If
  End Sub

  ''' <summary>
  ''' Unregisters the given bindable object.
  ''' </summary>
  ''' <param name="obj">The object that should be unregistered.</param>
  ''' <remarks></remarks>
  Public Sub UnregisterObject(obj As Bindable)
    Dim bound = FindBindableById(obj.BindingPath)
    If bound IsNot Nothing Then
      bindableObjects.Remove(bound)
    End If
  End Sub

  ''' <summary>
  ''' Finds a registered Bindable by given binding path.
  ''' </summary>
  ''' <param name="path">The binding path to look for.</param>
  ''' <remarks></remarks>
  Public Function FindBindableById(path As BindingPath) As Bindable
    ' Linear scan over every registered Bindable. Each MIDI source adds 2176 of them.
    For i = 0 To bindableObjects.Count - 1
      If bindableObjects(i).BindingPath.Equals(path) Then Return bindableObjects(i)
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Clears every Bindable, but the sources stay in bindingSources.
  ''' </summary>
  Public Sub UnregisterAll()
    For Each source In bindingSources
      source.Unregister()
    Next
    bindableObjects.Clear()
  End Sub
End Module
