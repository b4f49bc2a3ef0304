''' <summary>
''' Holds one 512-byte buffer per DMX universe and sends them all each time OutputDMX runs: to local
''' DMX devices, and also over Art-Net and ESP Net when a universe's settings enable them. Callers
''' write levels with setDMX and read copies with getDMX. They can force channels to full through
''' the text commands of ExecuteCommand or through ChannelCheck. initDMX or rebuildUniverses must
''' run first, because until then the buffer list is empty: writes to any universe from zero up are
''' dropped, reads return Nothing and OutputDMX sends nothing. All shared state is guarded by one
''' lock object, so these calls may come from different threads.
''' </summary>
Public Class output

    ''' <summary>
    ''' One 512-slot buffer per universe, indexed from zero, replaced wholesale by initDMX and
    ''' rebuildUniverses.
    ''' </summary>
    Private universes As New System.Collections.Generic.List(Of Byte())
    Private artnet As New Art_Net(False)
    Private espnet As New ESPNet(False)
    Private dmxOut As New DMXOutput
    Private settings As systemSettings

    ' Channel check values
    Private channelCheckVals(511) As Boolean
    ''' <summary>
    ''' Zero-based universe that the flags in channelCheckVals belong to; moving the check to
    ''' another universe clears every flag.
    ''' </summary>
    Private channelCheckUniverse As Integer = 0
    ''' <summary>
    ''' Set by the most recent ChannelCheck call; while it is false, OutputDMX sends the raw buffers
    ''' and ignores the flags.
    ''' </summary>
    Private bChannelCheck As Boolean

    ' Sync object
    Private syncObject As New Object
    
    Public Structure UniverseAddress
        Dim Universe As Integer
        Dim Address As Integer
    End Structure

    ''' <summary>
    ''' Copies dmx into the universe buffer starting at offset. A write that would run past slot
    ''' 512, or that targets a universe with no buffer, is dropped whole rather than partly applied.
    ''' For example, offset 500 with 13 bytes is rejected because 513 &gt; 512, while 12 bytes fills
    ''' slots 500 to 511.
    ''' </summary>
    Public Sub setDMX(ByVal dmx As Byte(), ByVal offset As Integer, ByVal universe As Integer)
        SyncLock syncObject
            If universe < universes.Count Then
                If (offset + dmx.Length) <= 512 Then
                    Array.Copy(dmx, 0, universes(universe), offset, dmx.Length)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing when the universe has no buffer, so callers must check the result before
    ''' using it.
    ''' </summary>
    Public Function getDMX(ByVal universe As Integer) As Byte()
        SyncLock syncObject
            If universe < universes.Count Then
                ' Make a copy so that the DMX data can't change in the middle of our processing...
                Dim retUniverse = New Byte(511) {}
                Array.Copy(universes(universe), 0, retUniverse, 0, retUniverse.Length)
                Return retUniverse
            End If
            Return Nothing
        End SyncLock
    End Function

    ' Returns zero on success, -1 on failure.
    Public Function ExecuteCommand(ByVal cmd As String) As Integer
        ' Arguments are separated by spaces, with + also accepted as a separator, and all numbers
        ' are one-based. "cc+2+10" splits to cc, 2, 10 and calls ChannelCheck(9, 1, True); "cc 10"
        ' alone targets universe index 0. Only the channel number is range-checked. Any other
        ' argument count, or an unknown command, falls through to return 0.
        SyncLock syncObject
            Dim sa() As String

            Dim i As Integer
            Dim j As Integer

            cmd = cmd.Replace("+", " ")
            sa = cmd.Split(New Char() {" "c})
            Select Case sa(0).ToLower
                Case "cc"
                    If sa.Count = 2 Then
                        If Not IsNumeric(sa(1)) OrElse CInt(sa(1)) < 1 OrElse CInt(sa(1)) > 512 Then
                            Return -1
                        End If
                        ChannelCheck(CInt(sa(1)) - 1, 0, True)
                    End If

                    If sa.Count = 3 Then
                        If (Not IsNumeric(sa(1))) Or (Not IsNumeric(sa(2))) OrElse CInt(sa(2)) < 1 OrElse CInt(sa(2)) > 512 Then
                            Return -1
                        End If
                        ChannelCheck(CInt(sa(2)) - 1, CInt(sa(1)) - 1, True)
                    End If
                    Return 0
                Case "rel"
                    If sa.Count = 2 Then
                        If Not IsNumeric(sa(1)) OrElse CInt(sa(1)) < 1 OrElse CInt(sa(1)) > 512 Then
                            Return -1
                        End If
                        ChannelCheck(CInt(sa(1)) - 1, 0, False)
                    End If

                    If sa.Count = 3 Then
                        If (Not IsNumeric(sa(1))) Or (Not IsNumeric(sa(2))) OrElse CInt(sa(2)) < 1 OrElse CInt(sa(2)) > 512 Then
                            Return -1
                        End If
                        ChannelCheck(CInt(sa(2)) - 1, CInt(sa(1)) - 1, False)
                    End If

                    ' With no arguments, every channel of every universe is released. Each call
                    ' moves the check to universe i, so the loop ends with the last universe
                    ' selected and channel check switched off.
                    If sa.Count = 1 Then
                        For i = 0 To universes.Count - 1
                            For j = 0 To 511
                                ChannelCheck(j, i, False)
                            Next
                        Next
                    End If
                    Return 0
            End Select
            Return 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends each universe once per call, using settings entry i for buffer i, so the settings list
    ''' needs at least as many entries as there are buffers. An Art-Net or ESP Net send is skipped
    ''' when that protocol is disabled or its universe number is negative.
    ''' </summary>
    Public Sub OutputDMX()
        SyncLock syncObject
            Dim universeData As List(Of systemSettings.UniverseData) = settings.getUniverses()

            For i As Integer = 0 To universes.Count - 1
                If bChannelCheck Then
                    ' While channel check is on, every universe is sent from a fresh copy. The
                    ' forced 255 levels therefore never reach the stored buffer, and they vanish
                    ' as soon as the check is released.
                    Dim CCOut = New Byte(511) {}

                    If i = channelCheckUniverse Then
                        For j As Integer = 0 To 511
                            If channelCheckVals(j) Then
                                CCOut(j) = 255
                            Else
                                CCOut(j) = universes(i)(j)
                            End If
                        Next
                    Else
                        For j As Integer = 0 To 511
                            CCOut(j) = universes(i)(j)
                        Next
                    End If
                    dmxOut.setDMX(i, CCOut)
                    If universeData(i).useArtnet Then
                        If universeData(i).universeNum >= 0 Then
                            artnet.SendDMX(universeData(i).universeNum, CCOut, 512)
                        End If
                    End If
                    If universeData(i).useESPnet Then
                        If universeData(i).ESPNetUniverse >= 0 Then
                            espnet.SendDMX(universeData(i).ESPNetUniverse, CCOut, 512)
                        End If
                    End If
                Else
                    dmxOut.setDMX(i, universes(i))
                    If universeData(i).useArtnet Then
                        If universeData(i).universeNum >= 0 Then
                            artnet.SendDMX(universeData(i).universeNum, universes(i), 512)
                        End If
                    End If
                    If universeData(i).useESPnet Then
                        If universeData(i).ESPNetUniverse >= 0 Then
                            espnet.SendDMX(universeData(i).ESPNetUniverse, universes(i), 512)
                        End If
                    End If
                End If
            Next
        End SyncLock
    End Sub

    Public Function getUniverseCount() As Integer
        SyncLock syncObject
            Return universes.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Points both network senders at the configured broadcast addresses, then replaces all buffers
    ''' with universeCount zeroed ones. Device i is initialised for universe i, so with 3 devices
    ''' and 2 universes only devices 0 and 1 are set up. Failures are logged, not thrown.
    ''' </summary>
    Public Sub initDMX(ByVal universeCount As Integer)
        SyncLock syncObject
            artnet.BroadcastAddress = settings.artnetIP
            espnet.BroadcastAddress = settings.espnetIP
            Try

                universes.Clear()
                For i As Integer = 0 To universeCount - 1
                    Dim u As Byte() = New Byte(511) {}
                    universes.Add(u)
                Next

                ' Init DMX controllers...
                For i As Integer = 0 To dmxOut.devices.Count - 1
                    If (universeCount > i) Then
                        dmxOut.initializeDevice(i, i, -1)
                    End If
                Next
            Catch ex As Exception
                log.logError(ex.Message, ex.StackTrace)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recreates the buffers using the count from settings and zeroes every level. Unlike initDMX,
    ''' it leaves the network addresses and the devices untouched.
    ''' </summary>
    Public Sub rebuildUniverses()
        SyncLock syncObject
            Try
                universes.Clear()
                For i As Integer = 0 To settings.getUniverseCount - 1
                    Dim u As Byte() = New Byte(511) {}
                    universes.Add(u)
                Next
            Catch ex As Exception
                log.logError(ex.Message, ex.StackTrace)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' address is zero-based and must be 0 to 511, or the array index throws. Switching to another
    ''' universe clears all earlier marks, so only one universe is checked at a time. The on/off
    ''' flag is shared, so releasing one channel turns off the override for every marked channel,
    ''' even though their flags stay set.
    ''' </summary>
    Public Sub ChannelCheck(ByVal address As Integer, ByVal universe As Integer, ByVal bOn As Boolean)
        SyncLock syncObject
            bChannelCheck = bOn
            If universe <> channelCheckUniverse Then
                Array.Clear(channelCheckVals, 0, channelCheckVals.Length)
            End If
            channelCheckUniverse = universe
            channelCheckVals(address) = bOn
        End SyncLock
    End Sub

    ''' <summary>
    ''' True only when the channel is marked and belongs to the current check universe; a mark is
    ''' reported even while channel check is off.
    ''' </summary>
    Public Function getChannelCheck(ByVal address As Integer, ByVal universe As Integer) As Boolean
        SyncLock syncObject
            Return universe = channelCheckUniverse AndAlso channelCheckVals(address)
        End SyncLock
    End Function

    Public Sub Close()
        SyncLock syncObject
            dmxOut.Close()
        End SyncLock
    End Sub

    Public Sub New(ByVal inSettings As systemSettings)
        settings = inSettings
    End Sub

    Private count As Integer
    Private demoDropTime As Long
    Private demoStartTime As Long
End Class
