' Holds the program's system settings (audio input, cue timing, MIDI and MSC devices, two network
' output addresses, a list of output universes and the enabled addon names) and persists them as
' XML under App_Data(). The constructor can call Load, which parses show\settings.xml, then calls
' setMidiDevices to turn the stored device names into device indices, then calls loadAddons for
' addons\settings.xml. Save writes the same element shapes back and then calls saveAddons. Every
' accessor and list method locks syncObject, so reads and writes from different threads run one at
' a time. The list getters and setters copy elements rather than exposing the internal lists, and
' importValues pulls another instance's values in and re-resolves the MIDI devices.
Imports System.Threading

Public Class systemSettings
    ''' <summary>
    ''' Save writes each universe's type as its integer value (None 0, Open_USB_DMX 1, USB_DMX_Pro
    ''' 2), so reordering or inserting members changes what existing settings files mean.
    ''' </summary>
    Enum OutputType
        None
        Open_USB_DMX
        USB_DMX_Pro
    End Enum
    ''' <summary>
    ''' In memory universeNum and ESPNetUniverse are one higher than the numbers in the file: Save
    ''' subtracts one and Load adds it back, so universe 1 is stored as 0 and read back as 1.
    ''' </summary>
    Public Structure UniverseData
        Public UniverseType As OutputType
        Public useArtnet As Boolean
        Public universeNum As Integer
        Public useESPnet As Boolean
        Public ESPNetUniverse As Byte
    End Structure
    ''' <summary>
    ''' The universe entries in file order; Load appends one default entry per universeData element
    ''' and fills it field by field.
    ''' </summary>
    Private Universes As New List(Of UniverseData)

    ''' <summary>
    ''' Addon names; they are saved to and loaded from their own file, separate from
    ''' show\settings.xml.
    ''' </summary>
    Private enabledAddons As New List(Of String)

#Region "Accessors"
    Private settingsAudioIn As Boolean
    Private settingsAudioInPort As String
    ''' <summary>
    ''' These initial values stay in effect whenever Load finds no text for the matching element, or
    ''' when no load happens at all.
    ''' </summary>
    Private settingsCueLength As Double = 3
    Private settingsCueFade As Double = 1.5

    Private settingsMidiIn As String
    Private settingsMidiInEnabled As Boolean
    Private settingsMidiOut As String
    Private settingsMidiOutEnabled As Boolean
    Private settingsMidiTimeCodeOutEnabled As Boolean = True

    Private settingsMSCDeviceID As Integer
    ''' <summary>
    ''' -1 means no device index; only setMidiDevices sets these, and they are not written to the
    ''' file but recomputed from the device names.
    ''' </summary>
    Private settingsMSCInputDevice As Integer = -1
    Private settingsMSCOutputDevice As Integer = -1

    Private settingsArtnetIP As String = "255.255.255.255"
    Private settingsEspnetIP As String = "255.255.255.255"

    ''' <summary>
    ''' crossfadeTime is held only in memory; Save, Load and importValues do not include it.
    ''' </summary>
    Private settingsCrossfadeTime As Double = 3

    Private settingsCueNestConfirm As Boolean = True

    Private settingsSimplifyInterface As Boolean = False
    Private settingsNoAssetUpdateNotifications As Boolean = False

    ''' <summary>
    ''' Each property reads or writes its backing field under syncObject; a thread may re-enter a
    ''' SyncLock it already holds, so methods that hold the lock can still call these properties.
    ''' </summary>
    Public Property AudioInput As Boolean
        Get
            SyncLock syncObject
                Return settingsAudioIn
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock syncObject
                settingsAudioIn = value
            End SyncLock
        End Set
    End Property
    Public Property AudioInputPort As String
        Get
            SyncLock syncObject
                Return settingsAudioInPort
            End SyncLock
        End Get
        Set(ByVal value As String)
            SyncLock syncObject
                settingsAudioInPort = value
            End SyncLock
        End Set
    End Property
    Public Property CueLength As Double
        Get
            SyncLock syncObject
                Return settingsCueLength
            End SyncLock
        End Get
        Set(ByVal value As Double)
            SyncLock syncObject
                settingsCueLength = value
            End SyncLock
        End Set
    End Property
    Public Property CueFade As Double
        Get
            SyncLock syncObject
                Return settingsCueFade
            End SyncLock
        End Get
        Set(ByVal value As Double)
            SyncLock syncObject
                settingsCueFade = value
            End SyncLock
        End Set
    End Property

    Public Property midiIn As String
        Get
            SyncLock syncObject
                Return settingsMidiIn
            End SyncLock
        End Get
        Set(ByVal value As String)
            SyncLock syncObject
                settingsMidiIn = value
            End SyncLock
        End Set
    End Property
    Public Property midiInEnabled As Boolean
        Get
            SyncLock syncObject
                Return settingsMidiInEnabled
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock syncObject
                settingsMidiInEnabled = value
            End SyncLock
        End Set
    End Property
    Public Property midiOut As String
        Get
            SyncLock syncObject
                Return settingsMidiOut
            End SyncLock
        End Get
        Set(ByVal value As String)
            SyncLock syncObject
                settingsMidiOut = value
            End SyncLock
        End Set
    End Property
    Public Property midiOutEnabled As Boolean
        Get
            SyncLock syncObject
                Return settingsMidiOutEnabled
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock syncObject
                settingsMidiOutEnabled = value
            End SyncLock
        End Set
    End Property
    Public Property midiTimeCodeOutEnabled As Boolean
        Get
            SyncLock syncObject
                Return settingsMidiTimeCodeOutEnabled
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock syncObject
                settingsMidiTimeCodeOutEnabled = value
            End SyncLock
        End Set
    End Property

    Public Property MSCDeviceID As Integer
        Get
            SyncLock syncObject
                Return settingsMSCDeviceID
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock syncObject
                settingsMSCDeviceID = value
            End SyncLock
        End Set
    End Property
    Public Property MSCInputDevice As Integer
        Get
            SyncLock syncObject
                Return settingsMSCInputDevice
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock syncObject
                settingsMSCInputDevice = value
            End SyncLock
        End Set
    End Property
    Public Property MSCOutputDevice As Integer
        Get
            SyncLock syncObject
                Return settingsMSCOutputDevice
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock syncObject
                settingsMSCOutputDevice = value
            End SyncLock
        End Set
    End Property

    Public Property artnetIP As String
        Get
            SyncLock syncObject
                Return settingsArtnetIP
            End SyncLock
        End Get
        Set(ByVal value As String)
            SyncLock syncObject
                settingsArtnetIP = value
            End SyncLock
        End Set
    End Property

    Public Property espnetIP As String
        Get
            SyncLock syncObject
                Return settingsEspnetIP
            End SyncLock
        End Get
        Set(ByVal value As String)
            SyncLock syncObject
                settingsEspnetIP = value
            End SyncLock
        End Set
    End Property

    Public Property crossfadeTime As Double
        Get
            SyncLock syncObject
                Return settingsCrossfadeTime
            End SyncLock
        End Get
        Set(ByVal value As Double)
            SyncLock syncObject
                settingsCrossfadeTime = value
            End SyncLock
        End Set
    End Property

    Public Property cueNestConfirm As Boolean
        Get
            SyncLock syncObject
                Return settingsCueNestConfirm
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock syncObject
                settingsCueNestConfirm = value
            End SyncLock
        End Set
    End Property

    Public Property simplifyInterface As Boolean
        Get
            SyncLock syncObject
                Return settingsSimplifyInterface
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock syncObject
                settingsSimplifyInterface = value
            End SyncLock
        End Set
    End Property

    Public Property noAssetUpdateNotifications As Boolean
        Get
            SyncLock syncObject
                Return settingsNoAssetUpdateNotifications
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock syncObject
                settingsNoAssetUpdateNotifications = value
            End SyncLock
        End Set
    End Property
#End Region

    ''' <summary>
    ''' A fixed en-US culture that the constructor applies to the creating thread.
    ''' </summary>
    Dim us As New Globalization.CultureInfo("en-US")

    Dim syncObject As Object

    Public Sub New(ByVal loadSettings As Boolean)
        ' This has to run before Load and before any property use, because every accessor locks
        ' syncObject and SyncLock on Nothing throws.
        syncObject = New Object
        ' This sets only the UI culture of the constructing thread, which governs resource lookup;
        ' number-to-text conversions follow CurrentCulture, which is left unchanged.
        Thread.CurrentThread.CurrentUICulture = us
        If loadSettings Then
            Load()
        End If
    End Sub

    Public Function getUniverseCount() As Integer
        SyncLock syncObject
            Return Universes.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds a new list under the lock; UniverseData is a structure, so each element is copied and
    ''' callers cannot change the stored entries through the result.
    ''' </summary>
    Public Function getUniverses() As List(Of UniverseData)
        SyncLock syncObject
            Dim lst As New List(Of UniverseData)
            For c As Integer = 0 To Universes.Count - 1
                lst.Add(Universes(c))
            Next
            Return lst
        End SyncLock
    End Function

    ''' <summary>
    ''' Replaces the whole universe list with copies of the caller's entries; later changes to the
    ''' caller's list do not reach this instance.
    ''' </summary>
    Public Sub setUniverses(lst As List(Of UniverseData))
        SyncLock syncObject
            Universes.Clear()
            For i As Integer = 0 To lst.Count - 1
                Universes.Add(lst(i))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a separate copy of the addon names so callers can iterate without holding the lock.
    ''' </summary>
    Public Function getEnabledAddons() As List(Of String)
        SyncLock syncObject
            Dim lst As New List(Of String)
            For c As Integer = 0 To enabledAddons.Count - 1
                lst.Add(enabledAddons(c))
            Next
            Return lst
        End SyncLock
    End Function

    ''' <summary>
    ''' Replaces the addon list wholesale; an empty input list clears all enabled addons.
    ''' </summary>
    Public Sub setEnabledAddons(addons As List(Of String))
        SyncLock syncObject
            enabledAddons.Clear()
            For i As Integer = 0 To addons.Count - 1
                enabledAddons.Add(addons(i))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies another instance's saved settings and universes into this one under this instance's
    ''' lock; it does not copy crossfadeTime or the addon list, and the MSC device indices are
    ''' recomputed rather than copied.
    ''' </summary>
    Public Sub importValues(settings As systemSettings)
        SyncLock syncObject
            AudioInput = settings.AudioInput
            AudioInputPort = settings.AudioInputPort
            CueLength = settings.CueLength
            CueFade = settings.CueFade
            midiIn = settings.midiIn
            midiOut = settings.midiOut
            midiInEnabled = settings.midiInEnabled
            midiOutEnabled = settings.midiOutEnabled
            midiTimeCodeOutEnabled = settings.midiTimeCodeOutEnabled
            MSCDeviceID = settings.MSCDeviceID
            cueNestConfirm = settings.cueNestConfirm
            simplifyInterface = settings.simplifyInterface
            noAssetUpdateNotifications = settings.noAssetUpdateNotifications
            artnetIP = settings.artnetIP
            espnetIP = settings.espnetIP
            ' Runs after the MIDI names and enabled flags are copied, because it matches devices
            ' using those values.
            setMidiDevices()
            Universes.Clear()
            ' The other instance's private list is readable here because both objects are the same
            ' class; the entries are structures, so they are copied.
            For c As Integer = 0 To settings.Universes.Count - 1
                Universes.Add(settings.Universes(c))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resolves midiIn and midiOut names to device indices by scanning every installed device
    ''' through the Sanford MIDI library. Both indices reset to -1 first, so a disabled direction or
    ''' an unmatched name ends as -1.
    ''' </summary>
    Private Sub setMidiDevices()
        SyncLock syncObject
            MSCInputDevice = -1
            MSCOutputDevice = -1
            If midiInEnabled Then
                ' The scan does not stop at the first match, so with devices named A, B, A and
                ' midiIn set to A the result is 2, the last match.
                For c As Integer = 0 To Sanford.Multimedia.Midi.InputDevice.DeviceCount - 1
                    Dim deviceInfo As Sanford.Multimedia.Midi.MidiInCaps = Sanford.Multimedia.Midi.InputDevice.GetDeviceCapabilities(c)
                    If deviceInfo.name = midiIn Then
                        MSCInputDevice = c
                    End If
                Next
            End If
            If midiOutEnabled Then
                For c As Integer = 0 To Sanford.Multimedia.Midi.OutputDeviceBase.DeviceCount - 1
                    Dim deviceInfo As Sanford.Multimedia.Midi.MidiOutCaps = Sanford.Multimedia.Midi.OutputDeviceBase.GetDeviceCapabilities(c)
                    If deviceInfo.name = midiOut Then
                        MSCOutputDevice = c
                    End If
                Next
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Serializes the settings by hand into show\settings.xml, overwriting any existing file, and
    ''' then saves the addon list.
    ''' </summary>
    Public Sub Save()
        SyncLock syncObject
            Dim xml As New System.Text.StringBuilder
            xml.AppendLine("<settings>")

            xml.AppendLine("<universes>")
            ' Takes a second lock on the list object itself in addition to syncObject while it
            ' iterates.
            SyncLock Universes
                For Each d In Universes
                    xml.AppendLine("<universeData>")
                    xml.AppendLine("<universeType>")
                    ' The enum is written as its integer, such as 2 for USB_DMX_Pro; Load assigns
                    ' that text straight back to the enum field.
                    xml.AppendLine(CInt(d.UniverseType))
                    xml.AppendLine("</universeType>")
                    xml.AppendLine("<useArtnet>")
                    ' CInt of a VB Boolean gives -1 for True and 0 for False, so flags are stored
                    ' as -1 or 0; Load converts that text back with VB's string-to-Boolean
                    ' conversion.
                    xml.AppendLine(CInt(d.useArtnet))
                    xml.AppendLine("</useArtnet>")
                    xml.AppendLine("<universeNum>")
                    ' Writes the zero-based form, so an in-memory universe 3 is stored as 2.
                    xml.AppendLine(d.universeNum - 1)
                    xml.AppendLine("</universeNum>")
                    xml.AppendLine("<useESPnet>")
                    xml.AppendLine(CInt(d.useESPnet))
                    xml.AppendLine("</useESPnet>")
                    xml.AppendLine("<ESPUniverseNum>")
                    xml.AppendLine(d.ESPNetUniverse - 1)
                    xml.AppendLine("</ESPUniverseNum>")
                    xml.AppendLine("</universeData>")
                Next
            End SyncLock
            xml.AppendLine("</universes>")

            ' Both addresses are written between their tags as plain text.
            xml.AppendLine("<artnetIP>" & artnetIP & "</artnetIP>")
            xml.AppendLine("<espnetIP>" & espnetIP & "</espnetIP>")
            ' Device names are escaped so characters such as < or & stay valid XML; XmlTextReader
            ' turns them back into the original characters on load.
            xml.AppendLine("<midiInputDevice>" & Security.SecurityElement.Escape(midiIn) & "</midiInputDevice>")
            xml.AppendLine("<midiOutputDevice>" & Security.SecurityElement.Escape(midiOut) & "</midiOutputDevice>")
            xml.AppendLine("<MSCInput>")
            xml.AppendLine(CInt(midiInEnabled))
            xml.AppendLine("</MSCInput>")
            xml.AppendLine("<MSCOutput>")
            xml.AppendLine(CInt(midiOutEnabled))
            xml.AppendLine("</MSCOutput>")
            xml.AppendLine("<MTCOutput>")
            xml.AppendLine(CInt(midiTimeCodeOutEnabled))
            xml.AppendLine("</MTCOutput>")
            xml.AppendLine("<MSCDeviceID>")
            xml.AppendLine(MSCDeviceID.ToString)
            xml.AppendLine("</MSCDeviceID>")
            xml.AppendLine("<audioInput>")
            xml.AppendLine(CInt(AudioInput))
            xml.AppendLine("</audioInput>")
            xml.AppendLine("<audioInputPort>" & Security.SecurityElement.Escape(AudioInputPort) & "</audioInputPort>")
            xml.AppendLine("<cueLength>")
            ' The Double is converted to text by VB's implicit conversion, and Load parses it back
            ' with the matching implicit conversion.
            xml.AppendLine(CueLength)
            xml.AppendLine("</cueLength>")
            xml.AppendLine("<cueFade>")
            xml.AppendLine(CueFade)
            xml.AppendLine("</cueFade>")
            ' These flags are written on one line with their tags but use the same -1 and 0
            ' encoding as the others.
            xml.AppendLine("<cueNestConfirm>" & CInt(cueNestConfirm) & "</cueNestConfirm>")
            xml.AppendLine("<simplifyInterface>" & CInt(simplifyInterface) & "</simplifyInterface>")
            xml.AppendLine("<noAssetUpdateNotifications>" & CInt(noAssetUpdateNotifications) & "</noAssetUpdateNotifications>")
            xml.AppendLine("</settings>")

            My.Computer.FileSystem.WriteAllText(App_Data() & "show\settings.xml", xml.ToString, False)
            ' Runs under the same lock, so both files are written in one locked step.
            saveAddons()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds the settings from show\settings.xml. Any exception, including a missing file, is
    ''' logged and ends parsing; values already assigned stay, and setMidiDevices and loadAddons are
    ''' skipped.
    ''' </summary>
    Public Sub Load()
        SyncLock syncObject
            ' Clearing first means a failed read leaves the universe list empty rather than
            ' holding stale entries.
            Universes.Clear()
            Try
                'Load our xml into memory and parse it
                Dim settingsXml As String = My.Computer.FileSystem.ReadAllText(App_Data() & "show\settings.xml")
                ' XmlResolver is set to Nothing so the reader resolves no external resources, and
                ' WhitespaceHandling.None drops whitespace-only nodes between elements.
                Dim doc As New Xml.XmlTextReader(New IO.StringReader(settingsXml))
                doc.XmlResolver = Nothing
                doc.WhitespaceHandling = Xml.WhitespaceHandling.None
                'declare vars
                Dim working As String = ""
                Dim FirstRun As Boolean = True
                Dim inDataPacket As Boolean = False
                'start to parse each node
                While doc.Read()
                    'If this node is the start of a element, and not info, fill working with name
                    If doc.IsStartElement Then working = doc.Name
                    'if this node is a value, use the name inside working to figure out what value
                    'of what variable is being stored, and assign it as such
                    If Not (doc.NodeType = Xml.XmlNodeType.Text) Then
                        ' Non-text nodes only shape the universe list: a universes start clears it
                        ' once, and each universeData start adds a blank entry for the text nodes
                        ' that follow.
                        If doc.IsStartElement Then
                            If doc.Name = "universes" Then
                                ' FirstRun limits the clear to the first universes element, so a
                                ' second one in the file adds to the list instead of clearing it.
                                If FirstRun Then
                                    Universes.Clear()
                                    FirstRun = False
                                Else
                                End If
                            ElseIf doc.Name = "universeData" Then
                                Universes.Add(New UniverseData)
                            End If
                        End If
                        If Not doc.IsStartElement Then

                        End If
                    ElseIf working = "universeType" Then
                        ' List indexers return copies of structures, so each field is set on a
                        ' local copy that is then stored back into the last slot. A field that
                        ' appears before any universeData makes the index -1, which throws and is
                        ' caught below.
                        Dim data As UniverseData = Universes(Universes.Count - 1)
                        ' The integer text is converted implicitly to OutputType, so 1 becomes
                        ' Open_USB_DMX.
                        data.UniverseType = doc.Value
                        Universes(Universes.Count - 1) = data
                    ElseIf working = "useArtnet" Then
                        Dim data As UniverseData = Universes(Universes.Count - 1)
                        data.useArtnet = doc.Value
                        Universes(Universes.Count - 1) = data
                    ElseIf working = "universeNum" Then
                        Dim data As UniverseData = Universes(Universes.Count - 1)
                        ' Adds back the one that Save subtracted, so a stored 0 becomes universe
                        ' 1.
                        data.universeNum = CInt(doc.Value) + 1
                        Universes(Universes.Count - 1) = data
                    ElseIf working = "useESPnet" Then
                        Dim data As UniverseData = Universes(Universes.Count - 1)
                        data.useESPnet = doc.Value
                        Universes(Universes.Count - 1) = data
                    ElseIf working = "ESPUniverseNum" Then
                        Dim data As UniverseData = Universes(Universes.Count - 1)
                        ' The result must fit in a Byte, or the conversion throws and parsing
                        ' stops in the catch.
                        data.ESPNetUniverse = CInt(doc.Value) + 1
                        Universes(Universes.Count - 1) = data
                    ElseIf working = "artnetIP" Then
                        artnetIP = doc.Value
                    ElseIf working = "espnetIP" Then
                        espnetIP = doc.Value
                    ElseIf working = "midiInputDevice" Then
                        midiIn = doc.Value
                    ElseIf working = "midiOutputDevice" Then
                        midiOut = doc.Value
                    ElseIf working = "MSCInput" Then
                        ' The text "-1" or "0" written by Save converts to True or False through
                        ' VB's implicit string-to-Boolean conversion.
                        midiInEnabled = doc.Value
                    ElseIf working = "MSCOutput" Then
                        midiOutEnabled = doc.Value
                    ElseIf working = "MTCOutput" Then
                        midiTimeCodeOutEnabled = doc.Value
                    ElseIf working = "MSCDeviceID" Then
                        ' Converts the text to an Integer; non-numeric text throws and ends the
                        ' load.
                        MSCDeviceID = doc.Value
                    ElseIf working = "audioInput" Then
                        AudioInput = doc.Value
                    ElseIf working = "audioInputPort" Then
                        AudioInputPort = doc.Value
                    ElseIf working = "cueLength" Then
                        ' Parsed implicitly as a Double, the reverse of how Save wrote it.
                        CueLength = doc.Value
                    ElseIf working = "cueFade" Then
                        CueFade = doc.Value
                    ElseIf working = "cueNestConfirm" Then
                        cueNestConfirm = doc.Value
                    ElseIf working = "simplifyInterface" Then
                        simplifyInterface = doc.Value
                    ElseIf working = "noAssetUpdateNotifications" Then
                        noAssetUpdateNotifications = doc.Value
                    End If
                End While
                ' Runs only after every element is read, so the device names and enabled flags are
                ' final before they are matched to indices.
                setMidiDevices()

                ' Runs only if the main file parsed without an exception.
                loadAddons()
            Catch ex As Exception
                ' Failures are logged rather than rethrown, so construction succeeds with defaults
                ' or with partly loaded values.
                logError(ex.Message, ex.StackTrace)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes each enabled addon name, escaped, as an addon element in addons\settings.xml,
    ''' overwriting the previous file.
    ''' </summary>
    Public Sub saveAddons()
        SyncLock syncObject
            Dim xml As New System.Text.StringBuilder

            xml.AppendLine("<enabledAddons>")
            For Each addon In enabledAddons
                xml.AppendLine("<addon>" & Security.SecurityElement.Escape(addon) & "</addon>")
            Next
            xml.AppendLine("</enabledAddons>")

            My.Computer.FileSystem.WriteAllText(App_Data() & "addons\settings.xml", xml.ToString, False)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears the addon list and refills it from addons\settings.xml. If the file is missing the
    ''' list stays empty, and a parse error keeps the names read so far and is logged.
    ''' </summary>
    Public Sub loadAddons()
        SyncLock syncObject
            enabledAddons.Clear()
            If My.Computer.FileSystem.FileExists(App_Data() & "addons\settings.xml") Then
                Try
                    'Load our xml into memory and parse it
                    Dim addonsXml As String = My.Computer.FileSystem.ReadAllText(App_Data() & "addons\settings.xml")
                    Dim doc As New Xml.XmlTextReader(New IO.StringReader(addonsXml))
                    doc.XmlResolver = Nothing
                    doc.WhitespaceHandling = Xml.WhitespaceHandling.None
                    'declare vars
                    Dim working As String = ""
                    Dim FirstRun As Boolean = True
                    Dim inDataPacket As Boolean = False
                    'start to parse each node
                    While doc.Read()
                        'If this node is the start of a element, and not info, fill working with name
                        If doc.IsStartElement Then working = doc.Name
                        'if this node is a value, use the name inside working to figure out what value
                        'of what variable is being stored, and assign it as such
                        If doc.NodeType = Xml.XmlNodeType.Text Then
                            If working = "addon" Then
                                enabledAddons.Add(doc.Value)
                            End If
                        End If
                    End While
                Catch ex As Exception
                    logError(ex.Message, ex.StackTrace)
                End Try
            End If
        End SyncLock
    End Sub
End Class
