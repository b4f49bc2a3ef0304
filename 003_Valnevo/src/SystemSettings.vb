''' <summary>
''' Holds the application's configuration, with one lock object guarding every field, and persists
''' it to two XML files. Each property copies its backing field inside SyncLock syncObject. Save
''' writes the show settings file and then calls saveAddons. Load clears the lists, parses the file,
''' then resolves MIDI device indexes and loads the addons file. importValues copies another
''' instance's values, re-resolves device indexes and registers bindings. Because the lock is
''' re-entrant on the same thread, methods that hold it can still call the locking setters and
''' helpers.
''' </summary>
Public Class SystemSettings

    ''' <summary>
    ''' Save writes these as their integer values with CInt, and Load casts the integer back.
    ''' Renumbering a member changes how existing settings files are read.
    ''' </summary>
    Public Enum OutputType
        None = 0
        Open_USB_DMX = 1
        USB_DMX_Pro = 2
    End Enum

    ''' <summary>
    ''' This is a value type, so reading an element from a list yields a copy. Load therefore reads
    ''' the element, changes the copy and writes it back to the same index.
    ''' </summary>
    Public Structure UniverseData
        Dim UniverseType As OutputType
        Dim useArtnet As Boolean
        ''' <summary>
        ''' Kept in memory as one more than the stored value. Save writes universeNum - 1 and Load
        ''' adds 1, so universe 1 is stored as 0.
        ''' </summary>
        Dim universeNum As Int32

        Dim useESPnet As Boolean
        ''' <summary>
        ''' Uses the same one-off shift as universeNum. The Byte minus Integer subtraction in Save
        ''' is done as Integer, so 0 is written as -1 without overflow. On Load, a stored value
        ''' outside -1..254 cannot fit the Byte and throws, which ends the load early.
        ''' </summary>
        Dim ESPNetUniverse As Byte
    End Structure
    ''' <summary>
    ''' Never handed out directly. getUniverses and setUniverses copy element by element under the
    ''' lock, so callers cannot change this list without holding the lock.
    ''' </summary>
    Private Universes As New List(Of UniverseData)
    ''' <summary>
    ''' Stored in its own file under addons rather than in the show settings file, through
    ''' saveAddons and loadAddons.
    ''' </summary>
    Private enabledAddons As New List(Of String)

    Private settingsAudioIn As Boolean
    ''' <summary>
    ''' Like every property in this class, the getter copies the field inside the lock and returns
    ''' it after release, and the setter assigns inside the lock. The lock makes each single read or
    ''' write atomic; a sequence of several property calls is not atomic.
    ''' </summary>
    Public Property AudioInput As Boolean
        Get
            Dim res As Boolean
            SyncLock syncObject
                res = settingsAudioIn
            End SyncLock
            Return res
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                settingsAudioIn = value
            End SyncLock
        End Set
    End Property
    Private settingsAudioInPort As String
    Public Property AudioInputPort As String
        Get
            Dim res As String
            SyncLock syncObject
                res = settingsAudioInPort
            End SyncLock
            Return res
        End Get
        Set(value As String)
            SyncLock syncObject
                settingsAudioInPort = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Save turns this into text and Load reads it with CDbl, both through Visual Basic conversion
    ''' in the thread's current culture. Both must run under the same culture for a value such as
    ''' 1.5 to round-trip.
    ''' </summary>
    Private settingsCueLength As Double = 3 ' length of each cue's hold time
    Public Property CueLength As Double
        Get
            Dim res As Double
            SyncLock syncObject
                res = settingsCueLength
            End SyncLock
            Return res
        End Get
        Set(value As Double)
            SyncLock syncObject
                settingsCueLength = value
            End SyncLock
        End Set
    End Property
    ''' <summary>
    ''' Persisted the same way as CueLength, as culture-dependent decimal text.
    ''' </summary>
    Private settingsCueFade As Double = 1.5
    Public Property CueFade As Double
        Get
            Dim res As Double
            SyncLock syncObject
                res = settingsCueFade
            End SyncLock
            Return res
        End Get
        Set(value As Double)
            SyncLock syncObject
                settingsCueFade = value
            End SyncLock
        End Set
    End Property

    Private settingsMidiIn As String
    ''' <summary>
    ''' A device name, not an index. setMidiDevices compares it with each input device's capability
    ''' name to find MSCInputDevice.
    ''' </summary>
    Public Property midiIn As String
        Get
            Dim res As String
            SyncLock syncObject
                res = settingsMidiIn
            End SyncLock
            Return res
        End Get
        Set(value As String)
            SyncLock syncObject
                settingsMidiIn = value
            End SyncLock
        End Set
    End Property
    Private settingsMidiInEnabled As Boolean
    ''' <summary>
    ''' When False, setMidiDevices skips the input scan and leaves MSCInputDevice at -1, whatever
    ''' midiIn holds.
    ''' </summary>
    Public Property midiInEnabled As Boolean
        Get
            Dim res As Boolean
            SyncLock syncObject
                res = settingsMidiInEnabled
            End SyncLock
            Return res
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                settingsMidiInEnabled = value
            End SyncLock
        End Set
    End Property
    Private settingsMidiOut As String
    ''' <summary>
    ''' Matched by name against the output devices in setMidiDevices to set MSCOutputDevice.
    ''' </summary>
    Public Property midiOut As String
        Get
            Dim res As String
            SyncLock syncObject
                res = settingsMidiOut
            End SyncLock
            Return res
        End Get
        Set(value As String)
            SyncLock syncObject
                settingsMidiOut = value
            End SyncLock
        End Set
    End Property
    Private settingsMidiOutEnabled As Boolean
    ''' <summary>
    ''' When False, MSCOutputDevice stays -1 after setMidiDevices.
    ''' </summary>
    Public Property midiOutEnabled As Boolean
        Get
            Dim res As Boolean
            SyncLock syncObject
                res = settingsMidiOutEnabled
            End SyncLock
            Return res
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                settingsMidiOutEnabled = value
            End SyncLock
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, so time code output is on unless a loaded file sets it to 0.
    ''' </summary>
    Private settingsMidiTimeCodeOutEnabled As Boolean = True
    Public Property midiTimeCodeOutEnabled As Boolean
        Get
            Dim res As Boolean
            SyncLock syncObject
                res = settingsMidiTimeCodeOutEnabled
            End SyncLock
            Return res
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                settingsMidiTimeCodeOutEnabled = value
            End SyncLock
        End Set
    End Property

    Private settingsMidiBindingIn As New List(Of String)
    ''' <summary>
    ''' The getter returns the stored list itself, not a copy. Callers that add or remove items do
    ''' so outside the lock. importValues and Load clear and refill this same instance.
    ''' </summary>
    Public Property midiBindingIn As List(Of String)
        Get
            Dim res As List(Of String)
            SyncLock syncObject
                res = settingsMidiBindingIn
            End SyncLock
            Return res
        End Get
        Set(value As List(Of String))
            SyncLock syncObject
                settingsMidiBindingIn = value
            End SyncLock
        End Set
    End Property
    Private settingsMidiBindingOut As New List(Of String)
    ''' <summary>
    ''' Shares the reference semantics of midiBindingIn. Save writes each entry as its own escaped
    ''' element.
    ''' </summary>
    Public Property midiBindingOut As List(Of String)
        Get
            Dim res As List(Of String)
            SyncLock syncObject
                res = settingsMidiBindingOut
            End SyncLock
            Return res
        End Get
        Set(value As List(Of String))
            SyncLock syncObject
                settingsMidiBindingOut = value
            End SyncLock
        End Set
    End Property

    Private settingsMSCDeviceID As Int32
    ''' <summary>
    ''' Save writes it with ToString and Load parses it with CInt. A non-numeric value throws and
    ''' stops the rest of the load.
    ''' </summary>
    Public Property MSCDeviceID As Int32
        Get
            Dim res As Int32
            SyncLock syncObject
                res = settingsMSCDeviceID
            End SyncLock
            Return res
        End Get
        Set(value As Int32)
            SyncLock syncObject
                settingsMSCDeviceID = value
            End SyncLock
        End Set
    End Property
    ''' <summary>
    ''' -1 means no device was resolved. The value is never saved. It is rebuilt from the device
    ''' name by setMidiDevices after Load and importValues.
    ''' </summary>
    Private settingsMSCInputDevice As Int32 = -1
    Public Property MSCInputDevice As Int32
        Get
            Dim res As Int32
            SyncLock syncObject
                res = settingsMSCInputDevice
            End SyncLock
            Return res
        End Get
        Set(value As Int32)
            SyncLock syncObject
                settingsMSCInputDevice = value
            End SyncLock
        End Set
    End Property
    Private settingsMSCOutputDevice As Int32 = -1
    ''' <summary>
    ''' Same -1 convention as MSCInputDevice, resolved from midiOut.
    ''' </summary>
    Public Property MSCOutputDevice As Int32
        Get
            Dim res As Int32
            SyncLock syncObject
                res = settingsMSCOutputDevice
            End SyncLock
            Return res
        End Get
        Set(value As Int32)
            SyncLock syncObject
                settingsMSCOutputDevice = value
            End SyncLock
        End Set
    End Property
    Private settingsNetworkInterface As String = ""
    ''' <summary>
    ''' Written to the file and read back as plain text, without escaping.
    ''' </summary>
    Public Property networkInterface As String
        Get
            Dim res As String
            SyncLock syncObject
                res = settingsNetworkInterface
            End SyncLock
            Return res
        End Get
        Set(value As String)
            SyncLock syncObject
                settingsNetworkInterface = value
            End SyncLock
        End Set
    End Property
    Private settingsArtnetIP As String = "255.255.255.255"
    ''' <summary>
    ''' Defaults to the limited broadcast address, so output goes to the whole local segment until
    ''' an address is loaded or set.
    ''' </summary>
    Public Property artnetIP As String
        Get
            Dim res As String
            SyncLock syncObject
                res = settingsArtnetIP
            End SyncLock
            Return res
        End Get
        Set(value As String)
            SyncLock syncObject
                settingsArtnetIP = value
            End SyncLock
        End Set
    End Property
    Private settingsEspnetIP As String = "255.255.255.255"
    ''' <summary>
    ''' Defaults to broadcast, like artnetIP, and is stored the same way.
    ''' </summary>
    Public Property espnetIP As String
        Get
            Dim res As String
            SyncLock syncObject
                res = settingsEspnetIP
            End SyncLock
            Return res
        End Get
        Set(value As String)
            SyncLock syncObject
                settingsEspnetIP = value
            End SyncLock
        End Set
    End Property
    Private settingsCrossfadeTime As Double = 3
    Public Property crossfadeTime As Double
        Get
            Dim res As Double
            SyncLock syncObject
                res = settingsCrossfadeTime
            End SyncLock
            Return res
        End Get
        Set(value As Double)
            SyncLock syncObject
                settingsCrossfadeTime = value
            End SyncLock
        End Set
    End Property
    Private settingsEnabledBindingMaps As New List(Of String)
    ''' <summary>
    ''' Returns the live list, like midiBindingIn. Load adds one entry for each EnabledBindingMap
    ''' element it meets, so duplicates in the file remain duplicates.
    ''' </summary>
    Public Property enabledBindingMaps As List(Of String)
        Get
            Dim res As List(Of String)
            SyncLock syncObject
                res = settingsEnabledBindingMaps
            End SyncLock
            Return res
        End Get
        Set(value As List(Of String))
            SyncLock syncObject
                settingsEnabledBindingMaps = value
            End SyncLock
        End Set
    End Property

    Private settingsAllowCueNesting As Boolean = False
    ''' <summary>
    ''' Stored as CInt of the Boolean, which is -1 for True and 0 for False. CBool on Load turns any
    ''' non-zero number back into True.
    ''' </summary>
    Public Property allowCueNesting As Boolean
        Get
            Dim res As Boolean
            SyncLock syncObject
                res = settingsAllowCueNesting
            End SyncLock
            Return res
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                settingsAllowCueNesting = value
            End SyncLock
        End Set
    End Property

    Private settingsCueNestConfirm As Boolean = True
    ''' <summary>
    ''' Defaults to True. Persisted as -1 or 0, like allowCueNesting.
    ''' </summary>
    Public Property cueNestConfirm As Boolean
        Get
            Dim res As Boolean
            SyncLock syncObject
                res = settingsCueNestConfirm
            End SyncLock
            Return res
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                settingsCueNestConfirm = value
            End SyncLock
        End Set
    End Property

    Private settingsSimplifyInterface As Boolean = False
    ''' <summary>
    ''' Defaults to False and is saved and imported with the other interface flags.
    ''' </summary>
    Public Property simplifyInterface As Boolean
        Get
            Dim res As Boolean
            SyncLock syncObject
                res = settingsSimplifyInterface
            End SyncLock
            Return res
        End Get
        Set(value As Boolean)
            SyncLock syncObject
                settingsSimplifyInterface = value
            End SyncLock
        End Set
    End Property

    Private settingsNoAssetUpdateNotifications As Boolean = False

	''' <summary>
	''' Persisted and imported like the other flags; a file without this element keeps the current
	''' value.
	''' </summary>
	Public Property noAssetUpdateNotifications As Boolean
		Get
			Dim res As Boolean
			SyncLock syncObject
				res = settingsNoAssetUpdateNotifications
			End SyncLock
			Return res
		End Get
		Set(value As Boolean)
			SyncLock syncObject
				settingsNoAssetUpdateNotifications = value
			End SyncLock
		End Set
	End Property

    ''' <summary>
    ''' Creates a new instance of the system settings class
    ''' </summary>
    ''' <param name="loadSettings">Specifies whether to attempt to read existing settings from file</param>
    Public Sub New(loadSettings As Boolean)
        ' Changes the UI culture of the calling thread only, setting it to the en-US culture held
        ' in us. Other threads, and the thread's formatting culture used by CStr and CDbl, are
        ' left as they are.
        System.Threading.Thread.CurrentThread.CurrentUICulture = us

        ' With False, the instance keeps its field defaults and empty lists until Load or
        ' importValues is called.
        If loadSettings Then
            Load()
        End If
	End Sub
    ''' <summary>
    ''' Reads the count under the lock so it matches the list at one instant. It can differ from a
    ''' later getUniverses call if another thread calls setUniverses in between.
    ''' </summary>
    Public Function getUniverseCount() As Int32
        Dim res As Int32
        SyncLock syncObject
            res = Universes.Count
        End SyncLock
        Return res
    End Function
    ''' <summary>
    ''' Builds a new list of struct copies. Changing an entry in the result has no effect here until
    ''' it is passed back through setUniverses.
    ''' </summary>
    Public Function getUniverses() As List(Of UniverseData)
        Dim res As List(Of UniverseData)
        SyncLock syncObject
            res = New List(Of UniverseData)
            For i As Int32 = 0 To Universes.Count - 1
                res.Add(Universes(i))
            Next
        End SyncLock
        Return res
    End Function
    ''' <summary>
    ''' Replaces the contents with copies of the elements of lst; the caller's list object is not
    ''' kept. Passing Nothing throws after Clear, which leaves the list empty.
    ''' </summary>
    Public Sub setUniverses(lst As List(Of UniverseData))
        SyncLock syncObject
            Universes.Clear()
            For i As Int32 = 0 To lst.Count - 1
                Universes.Add(lst(i))
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns a snapshot, so the caller may change it freely without affecting what saveAddons
    ''' writes.
    ''' </summary>
    Public Function getEnabledAddons() As List(Of String)
        Dim res As List(Of String)
        SyncLock syncObject
            res = New List(Of String)
            For i As Int32 = 0 To enabledAddons.Count - 1
                res.Add(enabledAddons(i))
            Next
        End SyncLock
        Return res
    End Function
    ''' <summary>
    ''' Copies the names in order; duplicates are kept as given.
    ''' </summary>
    Public Sub setEnabledAddons(addons As List(Of String))
        SyncLock syncObject
            enabledAddons.Clear()
            For i As Int32 = 0 To addons.Count - 1
                enabledAddons.Add(addons(i))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies another instance's values into this one while holding this instance's lock. Reading
    ''' settings' properties also takes that instance's lock in turn. MSCInputDevice and
    ''' MSCOutputDevice are not copied but recomputed, and the addons list is left as it was.
    ''' </summary>
    Public Sub importValues(settings As SystemSettings)
        SyncLock syncObject
            Me.AudioInput = settings.AudioInput
            AudioInputPort = settings.AudioInputPort
            CueLength = settings.CueLength
            CueFade = settings.CueFade

            midiIn = settings.midiIn
            midiOut = settings.midiOut
            midiInEnabled = settings.midiInEnabled
            midiOutEnabled = settings.midiOutEnabled
            midiTimeCodeOutEnabled = settings.midiTimeCodeOutEnabled
            MSCDeviceID = settings.MSCDeviceID

            allowCueNesting = settings.allowCueNesting
            cueNestConfirm = settings.cueNestConfirm
            simplifyInterface = settings.simplifyInterface
			noAssetUpdateNotifications = settings.noAssetUpdateNotifications

            artnetIP = settings.artnetIP
            espnetIP = settings.espnetIP
            networkInterface = settings.networkInterface

            ' Must come after the names and enabled flags above are assigned, because it reads
            ' midiIn, midiOut, midiInEnabled and midiOutEnabled to rebuild the device indexes.
            setMidiDevices()

            Universes.Clear()
            ' Universes is private, but the code is inside the same class, so it can read the
            ' other instance's list directly.
            For i As Int32 = 0 To settings.Universes.Count - 1
                Universes.Add(settings.Universes(i))
            Next

            ' Clears and refills the list in place rather than replacing it, so any code holding a
            ' reference from the getter sees the new entries.
            midiBindingIn.Clear()
            For Each s In settings.midiBindingIn
                midiBindingIn.Add(s)
            Next
            midiBindingOut.Clear()
            For Each s In settings.midiBindingOut
                midiBindingOut.Add(s)
            Next

            enabledBindingMaps.Clear()
            For Each m In settings.enabledBindingMaps
                enabledBindingMaps.Add(m)
            Next

            ' Called last so that the registry sees the binding lists and device settings already
            ' copied in.
            BindingRegistry.RegisterDevices(Me)


        End SyncLock

    End Sub

    ''' <summary>
    ''' Turns the saved device names into device indexes. Both indexes are reset first, so a
    ''' disabled or missing device leaves -1. The loop does not stop at the first match, so the last
    ''' matching index wins. For example, with inputs named A, B, A and midiIn set to A, the result
    ''' is 2.
    ''' </summary>
    Private Sub setMidiDevices()
        SyncLock syncObject
            MSCInputDevice = -1
            MSCOutputDevice = -1
            If midiInEnabled Then
                For i As Int32 = 0 To Sanford.Multimedia.Midi.InputDevice.DeviceCount - 1
                    If Sanford.Multimedia.Midi.InputDevice.GetDeviceCapabilities(i).name = midiIn Then
                        MSCInputDevice = i
                    End If
                Next
            End If
            If midiOutEnabled Then
                For i As Int32 = 0 To Sanford.Multimedia.Midi.OutputDeviceBase.DeviceCount - 1
                    If Sanford.Multimedia.Midi.OutputDeviceBase.GetDeviceCapabilities(i).name = midiOut Then
                        MSCOutputDevice = i
                    End If
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the XML by string concatenation and overwrites the show settings file, then writes
    ''' the addons file through saveAddons. Numeric and Boolean values go on their own lines between
    ''' the tags, and free-text device, binding and port names are escaped.
    ''' </summary>
    Public Sub Save()
        SyncLock syncObject
            Dim writer As New System.Text.StringBuilder
            writer.AppendLine("<settings>")

            writer.AppendLine("<universes>")
            ' Locks the list object itself, inside the outer syncObject lock.
            SyncLock Universes
                For Each universe In Universes
                    writer.AppendLine("<universeData>")
                    writer.AppendLine("<universeType>")
                    ' The enum goes out as its integer, for example USB_DMX_Pro becomes 2.
                    writer.AppendLine(CInt(universe.UniverseType))
                    writer.AppendLine("</universeType>")
                    writer.AppendLine("<useArtnet>")
                    writer.AppendLine(CInt(universe.useArtnet))
                    writer.AppendLine("</useArtnet>")
                    writer.AppendLine("<universeNum>")
                    ' Applies the -1 shift that Load undoes, so universe 1 is written as 0.
                    writer.AppendLine(universe.universeNum - 1)
                    writer.AppendLine("</universeNum>")
                    writer.AppendLine("<useESPnet>")
                    writer.AppendLine(CInt(universe.useESPnet))
                    writer.AppendLine("</useESPnet>")
                    writer.AppendLine("<ESPUniverseNum>")
                    writer.AppendLine(universe.ESPNetUniverse - 1)
                    writer.AppendLine("</ESPUniverseNum>")
                    writer.AppendLine("</universeData>")
                Next
            End SyncLock
            writer.AppendLine("</universes>")
            writer.AppendLine("<networkInterface>" & networkInterface & "</networkInterface>")
            writer.AppendLine("<artnetIP>" & artnetIP & "</artnetIP>")
            writer.AppendLine("<espnetIP>" & espnetIP & "</espnetIP>")

            ' SecurityElement.Escape replaces the five XML special characters with entities, and
            ' the reader turns them back on Load.
            writer.AppendLine("<midiInputDevice>" & Security.SecurityElement.Escape(midiIn) & "</midiInputDevice>")
            writer.AppendLine("<midiOutputDevice>" & Security.SecurityElement.Escape(midiOut) & "</midiOutputDevice>")
            writer.AppendLine("<MSCInput>")
            ' CInt(True) is -1, so an enabled flag is stored as -1 and read back as True by CBool.
            writer.AppendLine(CInt(midiInEnabled))
            writer.AppendLine("</MSCInput>")
            writer.AppendLine("<MSCOutput>")
            writer.AppendLine(CInt(midiOutEnabled))
            writer.AppendLine("</MSCOutput>")
            writer.AppendLine("<MTCOutput>")
            writer.AppendLine(CInt(midiTimeCodeOutEnabled))
            writer.AppendLine("</MTCOutput>")
            writer.AppendLine("<MSCDeviceID>")
            writer.AppendLine(MSCDeviceID.ToString)
            writer.AppendLine("</MSCDeviceID>")
            writer.AppendLine("<MIDIBindingInputs>")
            For Each s In midiBindingIn
                writer.AppendLine("<MIDIBindingInput>" & Security.SecurityElement.Escape(s) & "</MIDIBindingInput>")
            Next
            writer.AppendLine("</MIDIBindingInputs>")
            writer.AppendLine("<MIDIBindingOutputs>")
            For Each s In midiBindingOut
                writer.AppendLine("<MIDIBindingOutput>" & Security.SecurityElement.Escape(s) & "</MIDIBindingOutput>")
            Next
            writer.AppendLine("</MIDIBindingOutputs>")
            writer.AppendLine("<EnabledBindingMaps>")
            For Each s In enabledBindingMaps
                writer.AppendLine("<EnabledBindingMap>" & Security.SecurityElement.Escape(s) & "</EnabledBindingMap>")
            Next
            writer.AppendLine("</EnabledBindingMaps>")
            writer.AppendLine("<audioInput>")
            writer.AppendLine(CInt(AudioInput))
            writer.AppendLine("</audioInput>")
            writer.AppendLine("<audioInputPort>" & Security.SecurityElement.Escape(AudioInputPort) & "</audioInputPort>")
            writer.AppendLine("<cueLength>")
            ' Implicit conversion of the Double to text in the current culture; see CueLength.
            writer.AppendLine(CueLength)
            writer.AppendLine("</cueLength>")
            writer.AppendLine("<cueFade>")
            writer.AppendLine(CueFade)
            writer.AppendLine("</cueFade>")
            writer.AppendLine("<allowCueNesting>" & CInt(allowCueNesting) & "</allowCueNesting>")
            writer.AppendLine("<cueNestConfirm>" & CInt(cueNestConfirm) & "</cueNestConfirm>")
            writer.AppendLine("<simplifyInterface>" & CInt(simplifyInterface) & "</simplifyInterface>")
			writer.AppendLine("<noAssetUpdateNotifications>" & CInt(noAssetUpdateNotifications) & "</noAssetUpdateNotifications>")
			writer.AppendLine("</settings>")

            ' The False argument makes this overwrite the file rather than append to it.
            My.Computer.FileSystem.WriteAllText(App_Data() & "show\settings.xml", writer.ToString, False)

            saveAddons()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the show settings file and applies each value it finds, element by element. The lists
    ''' are cleared first. If an exception occurs part way, the lists may stay partly filled and any
    ''' properties not yet reached keep their previous values.
    ''' </summary>
    Public Sub Load()
        SyncLock syncObject
            Universes.Clear()
            midiBindingIn.Clear()
            midiBindingOut.Clear()
            enabledBindingMaps.Clear()
            Try
                ' The whole file is read into memory and parsed from a string reader, so no file
                ' handle stays open while parsing.
                Dim txt = My.Computer.FileSystem.ReadAllText(App_Data() & "show\settings.xml")
                Dim reader As New System.Xml.XmlTextReader(New IO.StringReader(txt))
                ' With no resolver, external entities and DTD references in the file are not
                ' fetched.
                reader.XmlResolver = Nothing
                ' Drops text nodes that are only whitespace, so only real values reach the Text
                ' branch below.
                reader.WhitespaceHandling = Xml.WhitespaceHandling.None

                ' Holds the name of the most recent start element. Each text node is assigned to
                ' that element, which works because every value sits directly inside its own tag.
                Dim curNode As String = ""
                ' Only the first universes element clears the list. Universes under any later
                ' universes element are appended to those already read.
                Dim allowAddUniverse As Boolean = True
                While (reader.Read())
                    If (reader.IsStartElement()) Then
                        curNode = reader.Name
                    End If
                    If reader.NodeType = Xml.XmlNodeType.Text Then
                        Select Case curNode
                            Case "universeType"
                                ' The value is written to the last universe added by a
                                ' universeData start tag. If this tag appears before any
                                ' universeData, the index is -1 and the exception ends the load.
                                Dim ud = Universes(Universes.Count - 1)
                                ud.UniverseType = CInt(reader.Value)
                                Universes(Universes.Count - 1) = ud
                            Case "useArtnet"
                                Dim ud = Universes(Universes.Count - 1)
                                ud.useArtnet = CBool(reader.Value)
                                Universes(Universes.Count - 1) = ud
                            Case "universeNum"
                                Dim ud = Universes(Universes.Count - 1)
                                ' Undoes the -1 written by Save, so a stored 0 becomes universe 1.
                                ud.universeNum = CInt(reader.Value) + 1
                                Universes(Universes.Count - 1) = ud
                            Case "useESPnet"
                                Dim ud = Universes(Universes.Count - 1)
                                ud.useESPnet = CBool(reader.Value)
                                Universes(Universes.Count - 1) = ud
                            Case "ESPUniverseNum"
                                Dim ud = Universes(Universes.Count - 1)
                                ' A stored -1 becomes 0, and 254 becomes 255. Anything larger
                                ' overflows the Byte and throws.
                                ud.ESPNetUniverse = CInt(reader.Value) + 1
                                Universes(Universes.Count - 1) = ud
                            Case "artnetIP"
                                artnetIP = reader.Value
                            Case "espnetIP"
                                espnetIP = reader.Value
                            Case "networkInterface"
                                networkInterface = reader.Value

                            Case "midiInputDevice"
                                midiIn = reader.Value
                            Case "midiOutputDevice"
                                midiOut = reader.Value
                            Case "MSCInput"
                                ' CBool of the stored text: -1 or any other non-zero number gives
                                ' True, and 0 gives False.
                                midiInEnabled = CBool(reader.Value)
                            Case "MSCOutput"
                                midiOutEnabled = CBool(reader.Value)
                            Case "MTCOutput"
                                midiTimeCodeOutEnabled = CBool(reader.Value)
                            Case "MSCDeviceID"
                                MSCDeviceID = CInt(reader.Value)

                            Case "MIDIBindingInput"
                                ' Each element occurrence adds one entry, in file order.
                                midiBindingIn.Add(reader.Value)
                            Case "MIDIBindingOutput"
                                midiBindingOut.Add(reader.Value)
                            Case "EnabledBindingMap"
                                enabledBindingMaps.Add(reader.Value)

                            Case "audioInput"
                                AudioInput = CBool(reader.Value)
                            Case "audioInputPort"
                                AudioInputPort = reader.Value

                            Case "cueLength"
                                ' Parsed in the current culture, matching how Save wrote it.
                                CueLength = CDbl(reader.Value)
                            Case "cueFade"
                                CueFade = CDbl(reader.Value)

                            Case "allowCueNesting"
                                allowCueNesting = CBool(reader.Value)
                            Case "cueNestConfirm"
                                cueNestConfirm = CBool(reader.Value)

                            Case "simplifyInterface"
                                simplifyInterface = CBool(reader.Value)

							Case "noAssetUpdateNotifications"
								noAssetUpdateNotifications = CBool(reader.Value)

                        End Select
                    Else
                        ' Start elements with no value only shape the structure: universeData
                        ' appends a default UniverseData that the field cases above then fill in.
                        If reader.IsStartElement() Then
                            Select Case reader.Name
                                Case "universes"
                                    If allowAddUniverse Then
                                        Universes.Clear()
                                        allowAddUniverse = False
                                    End If
                                Case "universeData"
                                    Universes.Add(New UniverseData)
                            End Select
                        End If
                        If reader.IsStartElement() Then
                            Continue While
                        End If
                    End If
                End While

                ' Runs only if parsing finished without error. It resolves device indexes from the
                ' names just read, then loads the addons file.
                setMidiDevices()

                loadAddons()
            Catch ex As Exception
                ' Any failure, including a missing settings file, is logged and not rethrown. The
                ' caller receives whatever state was reached before the failure.
                Log.logError(ex.Message, ex.StackTrace)
            End Try
        End SyncLock
    End Sub


    ''' <summary>
    ''' Writes one escaped addon element per enabled addon and overwrites the addons settings file
    ''' each time.
    ''' </summary>
    Public Sub saveAddons()
        SyncLock syncObject
            Dim writer As New System.Text.StringBuilder
            writer.AppendLine("<enabledAddons>")
            For Each addon In enabledAddons
                writer.AppendLine("<addon>" & Security.SecurityElement.Escape(addon) & "</addon>")
            Next
            writer.AppendLine("</enabledAddons>")

            My.Computer.FileSystem.WriteAllText(App_Data() & "addons\settings.xml", writer.ToString, False)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Clears the list first, so a missing file yields no enabled addons. A parse error leaves only
    ''' the addons read before the failure.
    ''' </summary>
    Public Sub loadAddons()
        SyncLock syncObject
            enabledAddons.Clear()

            If My.Computer.FileSystem.FileExists(App_Data() & "addons\settings.xml") Then
                Try
                    ' Reads straight from the file path. The Using block closes the file even when
                    ' parsing throws.
                    Using reader As New System.Xml.XmlTextReader(App_Data() & "addons\settings.xml")
                    reader.XmlResolver = Nothing
                    reader.WhitespaceHandling = Xml.WhitespaceHandling.None


                    Dim curNode As String = ""
                    While (reader.Read())
                        If (reader.IsStartElement()) Then
                            curNode = reader.Name
                        End If
                        If reader.NodeType = Xml.XmlNodeType.Text Then
                            ' Only text directly under an addon element is taken. The text of any
                            ' other element is ignored.
                            If curNode = "addon" Then
                                enabledAddons.Add(reader.Value)
                            End If
                        End If
                    End While
                    End Using
                Catch ex As Exception
                    Log.logError(ex.Message, ex.StackTrace)
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The culture applied to the constructing thread's UI culture.
    ''' </summary>
    Private us As New System.Globalization.CultureInfo("en-US")
    ''' <summary>
    ''' The single lock for all mutable state in the instance. Monitor locks are re-entrant, so a
    ''' method holding it can call the locking properties and helpers on the same thread without
    ''' blocking.
    ''' </summary>
    Private syncObject As New Object()
End Class
