''' <summary>
''' Keeps one 512-byte level buffer per DMX universe and sends them out through USB devices, ArtNet
''' and ESPNet. Callers write levels with setDMX, and OutputDMX merges each buffer with a parallel
''' table of channel-check flags that force a channel to 255 before sending it to every output
''' enabled for that universe. ExecuteCommand turns text such as "cc 1:1-1:10" into flag changes. No
''' buffers exist until initDMX or rebuildUniverses runs, and every public member takes the same
''' lock, so a rebuild cannot land in the middle of an output pass.
''' </summary>
Public Class Output
    Structure UniverseAddress
        Dim Universe As Integer
        Dim Address As Integer
    End Structure

    ''' <summary>
    ''' The index is the 0-based universe, and each array holds 512 bytes, one per channel.
    ''' </summary>
    Dim universes As New List(Of Byte())()
    Dim artnet As New ArtNet(False)
    Dim espnet As New ESPNet(False)
    Dim dmxOut As New DMXOutput()
    ''' <summary>
    ''' Parallel to universes and rebuilt together with it, so both lists have the same count.
    ''' </summary>
    Dim channelCheckUniverses As New List(Of Boolean())()
    Dim bChannelCheck As Boolean
    Dim model As ShowData
    Public Master As Double = 1

    Dim syncObject As New Object

    Dim count As Integer

    Public Sub setDMX(dmx() As Byte, offset As Integer, universe As Integer)
        SyncLock syncObject
            ' Out-of-range writes are dropped without error. A 10-byte block at offset 505 (515 >
            ' 512) is ignored, and so is a universe past the end.
            If (universe < universes.Count AndAlso offset + dmx.Length <= 512) Then
                 Array.Copy(dmx, 0, universes(universe), offset, dmx.Length)
            End If
        End SyncLock
    End Sub

    Public Function getDMX(universe As Integer) As Byte()
        SyncLock syncObject
            If (universe < universes.Count) Then
                ' Returns a copy, so callers cannot change the live buffer through it.
                Dim d(511) As Byte
                Array.Copy(universes(universe), 0, d, 0, d.Length)
                Return d
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Tick times for the evaluation-mode blackouts. Both start at 0, so the first OutputDMX in
    ''' that mode blacks out at once.
    ''' </summary>
    Dim demoDropTime As Long
    Dim demoStartTime As Long

    ''' <summary>
    ''' Text channels and defaultUniverse are 1-based. "cc" turns checks on, and "rel" with no list
    ''' releases every channel. Returns -1 when any entry fails to parse or is out of range and 0 otherwise, including
    ''' for unknown commands.
    ''' </summary>
    Public Function ExecuteCommand(cmd As String, Optional defaultUniverse As Integer = 1) As Integer
        SyncLock syncObject
            ' Only the first two space-separated tokens are used, so a channel list must contain
            ' no spaces.
            Dim cmdSplit As String() = cmd.Split(" ")
            Dim command As String = cmdSplit(0).ToLower()
            Dim channels As List(Of UniverseAddress) = Nothing

            If (cmdSplit.Count > 1) Then
                Dim channels_raw = cmdSplit(1).ToLower()
                channels = parseChannelText(channels_raw, defaultUniverse)
                If channels Is Nothing Then
                    Return -1 'parsing error
                End If
                For Each ua As UniverseAddress In channels
                    ' Parsed entries are 0-based here. This rejects channel 0, channels above 512
                    ' and universes outside the buffers before any flag changes, so a bad list
                    ' changes nothing.
                    If (ua.Universe < 0 OrElse ua.Universe >= channelCheckUniverses.Count OrElse ua.Address < 0 OrElse ua.Address > 511) Then
                        Return -1
                    End If
                Next
            End If

            If (command = "cc") Then
                If (channels IsNot Nothing) Then
                    For Each channel As UniverseAddress In channels
                        ChannelCheck(channel.Address, channel.Universe, True)
                    Next
                End If
            ElseIf (command = "rel") Then
                If (channels IsNot Nothing) Then
                    For Each channel As UniverseAddress In channels
                        ChannelCheck(channel.Address, channel.Universe, False)
                    Next
                Else
                    ' Releasing everything walks all 512 channels of every universe.
                    For u As Integer = 0 To channelCheckUniverses.Count - 1
                        For c As Integer = 0 To 511
                            ChannelCheck(c, u, False)
                        Next
                    Next
                End If


            End If
            Return 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns 0-based addresses, or Nothing as soon as any entry fails, which discards the entries
    ''' already parsed.
    ''' </summary>
    Private Function parseChannelText(text As String, defaultUniverse As Integer) As List(Of UniverseAddress)
        Dim args As String() = text.Split(",")
        Dim out As New List(Of UniverseAddress)
        For Each arg As String In args
            Dim trimmed As String = arg.Trim()
            If (trimmed.Contains("-")) Then
                ' Only the first two parts of a range are read, so "1-5-9" is treated as 1-5.
                Dim addresses As String() = trimmed.Split("-")
                Dim minAddr As UniverseAddress = parseChannel(addresses(0), defaultUniverse)
                Dim maxAddr As UniverseAddress = parseChannel(addresses(1), defaultUniverse)

                'If the parse failed, just return null
                If (minAddr.Universe = -1 Or maxAddr.Universe = -1) Then
                    Return Nothing
                End If

                'Convert to all raw addresses
                Dim minEncoded As Integer = (minAddr.Universe - 1) * 512 + minAddr.Address - 1
                Dim maxEncoded As Integer = (maxAddr.Universe - 1) * 512 + maxAddr.Address - 1

                ' Reversed ranges are accepted: 10-1 produces the same list as 1-10.
                If (minEncoded > maxEncoded) Then
                    'make sure min goes first
                    Dim t As Integer = minEncoded
                    minEncoded = maxEncoded
                    maxEncoded = t
                End If

                'Add all addresses to the list
                For i As Integer = minEncoded To maxEncoded
                    Dim ua As New UniverseAddress()
                    ' Decoding already yields 0-based values, so no shift is applied. A channel 0
                    ' encodes to -1 and decodes to universe -1, which ExecuteCommand rejects.
                    ua.Universe = Math.Floor(i / 512)
                    ua.Address = i Mod 512
                    out.Add(ua)
                Next

            Else
                'Parse as a single address
                Dim address As UniverseAddress = parseChannel(trimmed, defaultUniverse)
                If (address.Universe = -1) Then
                    Return Nothing
                Else
                    'Shift values
                    address.Universe -= 1
                    address.Address -= 1

                    out.Add(address)
                End If
            End If
        Next
        Return out
    End Function


    ''' <summary>
    ''' Parses "u:c", "u.c", or a bare "c" that takes defaultUniverse; the numbers stay 1-based. A
    ''' Universe of -1 marks failure.
    ''' </summary>
    Private Function parseChannel(text As String, defaultUniverse As Integer) As UniverseAddress
        Dim ua As New UniverseAddress
        ua.Universe = defaultUniverse

        Dim containsColon As Boolean = text.Contains(":")
        Dim containsPeriod As Boolean = text.Contains(".")

        If (containsColon Or containsPeriod) Then
            Dim b As String() = Nothing
            ' A colon wins over a period when both appear.
            If (containsColon) Then
                b = text.Split(":")
            ElseIf (containsPeriod) Then
                b = text.Split(".")
            End If

            If (IsNumeric(b(0).Trim())) Then
                ua.Universe = Convert.ToInt32(b(0).Trim())
            Else
                ua.Universe = -1
            End If

            ' A bad channel part also reports failure through Universe, the only field the callers
            ' test.
            If (IsNumeric(b(1).Trim())) Then
                ua.Address = Convert.ToInt32(b(1).Trim())
            Else
                ua.Universe = -1
            End If
        Else
            If (IsNumeric(text.Trim())) Then
                ua.Address = Convert.ToInt32(text)
            Else
                ua.Universe = -1
            End If
        End If

        Return ua
    End Function


    Public Sub OutputDMX()
        SyncLock syncObject

            'Starting with v1.1.6, Demo Mode has moved here from Constructions.ShowData
            If model.EvaluationMode Then
                Dim r As New Random()
                Dim bDrop As Boolean = False
                ' Ticks are 100 ns. Each drop schedules the next one 45 to 60 s ahead (600,000,000
                ' ticks less up to 150,000,000), and the blackout lasts 3 s after each drop.
                If (DateTime.Now.Ticks >= demoDropTime) Then
                    demoStartTime = DateTime.Now.Ticks + 30000000 '3 seconds
                    demoDropTime = DateTime.Now.Ticks + 600000000 - (r.NextDouble() * 150000000)
                    For i = 0 To universes.Count - 1
                        Dim blackout(511) As Byte
                        ' Replacing the buffers with zeroed arrays discards the stored levels, so
                        ' after the blackout, channels stay at 0 until callers write them again.
                        universes(i) = blackout
                    Next
                    bDrop = True
                End If
                If (DateTime.Now.Ticks < demoStartTime) Then
                    For i = 0 To universes.Count - 1
                        Dim blackout(511) As Byte
                        universes(i) = blackout
                    Next
                    bDrop = True
                End If

                ' Set on every call in this mode, so it is True only while a blackout window is
                ' active.
                model.OutputShutoff = bDrop
            End If

            'START NEW ARTNET CODE
            Dim universeList As List(Of SystemSettings.UniverseData) = model.settings.getUniverses()

            'END OF NEW ARTNET
            For i = 0 To universes.Count - 1
                ' A fresh array per universe, so the channel-check override never alters the
                ' stored levels.
                Dim toUniverse(511) As Byte
                For m = 0 To 511
                    If (channelCheckUniverses(i)(m)) Then
                        toUniverse(m) = 255
                    Else
                        toUniverse(m) = universes(i)(m)
                    End If
                Next

                ' Device i receives universe i, matching the mapping set up in initDMX.
                dmxOut.setDMX(i, toUniverse)

                ' Network output is chosen per universe and is skipped when disabled or when the
                ' target number is negative.
                If (universeList(i).useArtnet AndAlso universeList(i).universeNum >= 0) Then
                    artnet.SendDMX(universeList(i).universeNum, toUniverse, 512)
                End If

                If (universeList(i).useESPnet AndAlso universeList(i).ESPNetUniverse >= 0) Then
                    espnet.SendDMX(universeList(i).ESPNetUniverse, toUniverse, 512)
                End If
            Next
        End SyncLock
    End Sub

    Public Function getUniverseCount() As Integer
        SyncLock syncObject
            Return universes.Count
        End SyncLock
    End Function

    Public Sub initDMX(universeCount As Integer)
        SyncLock syncObject
            ' Network targets are applied only here, so changing the interface or broadcast
            ' addresses needs a new initDMX call.
            artnet.NetworkInterface = model.settings.networkInterface
            espnet.NetworkInterface = model.settings.networkInterface
            artnet.BroadcastAddress = model.settings.artnetIP
            espnet.BroadcastAddress = model.settings.espnetIP


            Try
                ' Clears all levels and channel-check flags. An exception is logged and can leave
                ' fewer buffers than requested.
                universes.Clear()
                channelCheckUniverses.Clear()

                For i As Integer = 0 To universeCount - 1
                    Dim uni As Byte() = New Byte(511) {}
                    universes.Add(uni)

                    Dim ch_uni(511) As Boolean
                    channelCheckUniverses.Add(ch_uni)
                Next

                'Init USB devices
                For i = 0 To dmxOut.devices.Count() - 1
                    If (universeCount > i) Then
                        dmxOut.initializeDevice(i, i, -1)
                    End If
                Next

            Catch e As Exception
                Log.logError(e.Message, e.StackTrace)
            End Try
        End SyncLock

    End Sub

    'Version added: 0.9.5
    'This should be called when setting universe settings
    Public Sub rebuildUniverses()
        SyncLock syncObject
            Try
                universes.Clear()
                channelCheckUniverses.Clear()

                ' Unlike initDMX, this takes the count from settings and leaves network targets
                ' and USB devices unchanged.
                For i As Integer = 0 To model.settings.getUniverseCount() - 1
                    Dim uni As Byte() = New Byte(511) {}
                    universes.Add(uni)

                    Dim ch_uni(511) As Boolean
                    channelCheckUniverses.Add(ch_uni)
                Next
            Catch e As Exception
                Log.logError(e.Message, e.StackTrace)
            End Try
        End SyncLock
    End Sub

    Public Sub ChannelCheck(address As Integer, universe As Integer, bOn As Boolean)
        SyncLock syncObject
            ' No range check here. ExecuteCommand validates its entries first; other callers must
            ' pass a 0-based universe below the buffer count and an address in 0..511.
            channelCheckUniverses(universe)(address) = bOn
        End SyncLock
    End Sub

    Public Function getChannelCheck(address As Integer, universe As Integer) As Boolean
        SyncLock syncObject
            Return channelCheckUniverses(universe)(address)
        End SyncLock
    End Function

    Public Sub Close()
        SyncLock syncObject
            dmxOut.Close()
        End SyncLock
    End Sub


    'Constructors *****************************************
    Public Sub New(model As ShowData)
        ' model must be set before initDMX, rebuildUniverses or OutputDMX, since each of them
        ' reads its settings.
        Me.model = model
    End Sub


End Class
