' Sends and receives DMX frames as UDP broadcasts on port 3333, marked by four-byte headers, and
' answers poll messages from other nodes. Outgoing frames go through SendDMX, which skips a
' universe whose data is unchanged unless a second has passed, and then through UDP_Send. UDP_Send
' also rebuilds the sending client when the IPv4 address of the chosen interface changes. Incoming
' datagrams are read on a background thread by UDP_Recieve and passed through the private
' DataArrival event to ESPReceive, which raises DMX_Recieved for data packets or sends a reply to
' a poll.
#Region " 'Imports's "
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.NetworkInformation
#End Region 'Imports's

Public Class ESPNet

#Region " Constructors "
    Sub New(Optional ListenForIncommingData As Boolean = True)

        ' The handler is attached before the listener starts, so the first datagram the receive
        ' thread reads already reaches ESPReceive.
        AddHandler DataArrival, AddressOf ESPReceive

        If ListenForIncommingData Then
            UDP_Listen(DefaultPort)
        End If

        ' SendDMX measures its one-second resend interval against this stopwatch, so it has to run
        ' from construction.
        sw.Start()

        ' Each of the 256 universes gets a zeroed 512-byte cache, so SendDMX can compare and copy
        ' without null checks.
        For i As Integer = 0 To lastData.Count - 1
            lastData(i) = New Byte(511) {}
        Next

    End Sub
#End Region 'Constructors

#Region " Members "
    ''' <summary>
    ''' The first four bytes of every packet choose its kind: poll, poll reply, acknowledge or DMX
    ''' data.
    ''' </summary>
    Dim PollHeader As Byte() = {Asc("E"), Asc("S"), Asc("P"), Asc("P")}
    Dim PollReplyHeader As Byte() = {Asc("E"), Asc("S"), Asc("P"), Asc("R")}
    Dim AcknowledgeHeader As Byte() = {Asc("E"), Asc("S"), Asc("A"), Asc("P")}
    Dim DataHeader As Byte() = {Asc("E"), Asc("S"), Asc("D"), Asc("D")}
    ''' <summary>
    ''' Public, so callers can send to a narrower broadcast address instead of the limited
    ''' broadcast.
    ''' </summary>
    Public BroadcastAddress As String = "255.255.255.255"
    ''' <summary>
    ''' One port serves for listening, for the broadcast destination and for binding the sending
    ''' client.
    ''' </summary>
    Dim DefaultPort As Short = 3333
    Dim _networkInterface As String

    Public Event DMX_Recieved As DMX_RecievedEventHandler
    Private Event NetworkError As NetworkErrorEventHandler
    Private Event DataArrival As DataArrivalEventHandler

    ''' <summary>
    ''' The value is matched against PhysicalAddress.ToString, which is hex digits with no
    ''' separators. Setting a different value immediately rebinds the sending client to that
    ''' interface's IPv4 address.
    ''' </summary>
    Public Property NetworkInterface As String
        Get
            Return _networkInterface
        End Get
        Set(ByVal value As String)
            If _networkInterface <> value Then
                _networkInterface = value
                initializeUDPClient(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the last frame sent for each universe. A Byte universe (0–255) always indexes inside
    ''' it.
    ''' </summary>
    Private lastData(255)() As Byte

    Private UDP_Server As UdpClient
    Private UDP_Client As New UdpClient
    Dim RecieveThread As Thread

    Private Enum PollReplyType
        ReplyAcknowledge = 0
        ReplyFull = 1
    End Enum

    Dim sw As New Stopwatch
    ''' <summary>
    ''' Holds the stopwatch time, in milliseconds, of the last send for each universe. Because every
    ''' entry starts at 0, an all-zero frame is first sent only once the stopwatch passes 1000 ms.
    ''' </summary>
    Dim universeTime(255) As Long

    Dim netCheckDelay As New Stopwatch

    Dim currentIPAddress As String
#End Region 'Members

#Region " Public Methods "
    ''' <summary>
    ''' A frame is sent when it differs from the cached one or when more than 1000 ms have passed
    ''' since that universe was last sent. Data needs at least 512 bytes, because both the
    ''' comparison and the cache copy read 512.
    ''' </summary>
    Public Sub SendDMX(ByVal Universe As Byte, ByVal Data As Byte(), ByVal DataLength As Short)
        If Not ArraysEqual(lastData(Universe), Data) Or sw.ElapsedMilliseconds - universeTime(Universe) > 1000 Then
            universeTime(Universe) = sw.ElapsedMilliseconds

            Buffer.BlockCopy(Data, 0, lastData(Universe), 0, 512)

            ' The upper bound 9+DataLength gives 10+DataLength bytes. For DataLength 512 the
            ' packet is 522 bytes, with data at offsets 9–520 and the final byte left at zero.
            Dim Packet(8 + DataLength + 1) As Byte 'Create a space for the header
            Buffer.BlockCopy(DataHeader, 0, Packet, 0, DataHeader.Length)

            Packet(4) = Universe
            Packet(5) = CByte(0)
            Packet(6) = CByte(1)
            ' The length field is always 512 whatever DataLength is. Here HiByte(512)=2 and
            ' LoByte(512)=0.
            Packet(7) = HiByte(512)
            Packet(8) = LoByte(512)
            'Appends the DMX Data
            Try
                Buffer.BlockCopy(Data, 0, Packet, 9, DataLength)
            Catch ex As Exception
                ' If DataLength exceeds Data's length, nothing is sent, but the cache and
                ' timestamp have already been updated.
                Exit Sub
            End Try

            UDP_Send(BroadcastAddress, DefaultPort, Packet)
        End If
    End Sub
#End Region 'Public Methods

#Region " Private Methods "
    ''' <summary>
    ''' The message is 5 bytes: the poll header plus the reply type (0 asks for an acknowledge, 1
    ''' for a full reply), which matches how ESPReceive reads byte 4.
    ''' </summary>
    Private Sub Poll(ByVal ReplyType As PollReplyType)
        Dim PollMessage(4) As Byte
        Array.Copy(PollHeader, PollMessage, 4)
        PollMessage(4) = ReplyType
        Me.UDP_Send(Me.BroadcastAddress, CInt(DefaultPort), PollMessage)
    End Sub

    Private Sub PollReply()
        ' The upper bound 28 gives 29 bytes. The MAC takes bytes 4–9, node class 10–11, the two
        ' IDs 12–13 and the zero-terminated owner name 14–24, and bytes 25–28 stay zero.
        Dim PollReplyMessage(28) As Byte
        Array.Copy(PollReplyHeader, PollReplyMessage, 4)

        Dim mac As PhysicalAddress = Nothing
        ' Only the first interface that GetAllNetworkInterfaces enumerates supplies the MAC.
        For Each nic In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            mac = nic.GetPhysicalAddress
            Exit For
        Next

        Buffer.BlockCopy(mac.GetAddressBytes, 0, PollReplyMessage, 4, 6) 'MAC address

        ' The node class is written low byte first.
        PollReplyMessage(10) = LoByte(1) 'Node class
        PollReplyMessage(11) = HiByte(1) 'Node class

        PollReplyMessage(12) = CByte(0) 'Programming MagicID
        PollReplyMessage(13) = CByte(0) 'Universe/Expansion MagicID

        'Owner Name
        PollReplyMessage(14) = Asc("L") 'L
        PollReplyMessage(15) = Asc("i") 'i
        PollReplyMessage(16) = Asc("g") 'g
        PollReplyMessage(17) = Asc("h") 'h
        PollReplyMessage(18) = Asc("t") 't
        PollReplyMessage(19) = Asc("f") 'f
        PollReplyMessage(20) = Asc("o") 'o
        PollReplyMessage(21) = Asc("r") 'r
        PollReplyMessage(22) = Asc("g") 'g
        PollReplyMessage(23) = Asc("e") 'e
        PollReplyMessage(24) = CByte(0) ' Null Terimnator
        '0 Padding 3 Bytes
        PollReplyMessage(25) = CByte(0)
        PollReplyMessage(26) = CByte(0)
        PollReplyMessage(27) = CByte(0)

        Me.UDP_Send(Me.BroadcastAddress, CInt(DefaultPort), PollReplyMessage)
    End Sub

    Private Sub Acknowledge()
        ' Five bytes: the acknowledge header followed by a single zero.
        Dim PollReplyAck(4) As Byte
        Array.Copy(AcknowledgeHeader, PollReplyAck, 4)

        PollReplyAck(4) = 0


        Me.UDP_Send(Me.BroadcastAddress, CInt(DefaultPort), PollReplyAck)
    End Sub

    ''' <summary>
    ''' Runs on the receive thread, so DMX_Recieved subscribers are called off the UI thread.
    ''' </summary>
    Private Sub ESPReceive(ByVal Data As Byte())
        Try
            Dim isPollReply As Boolean = True
            Dim isData As Boolean = True
            'Check if Poll Packet.
            For i As Integer = 0 To PollHeader.Length - 1
                If Data(i) <> PollHeader(i) Then
                    isPollReply = False
                End If
            Next
            'Chek If DMX Data packet
            For i As Integer = 0 To DataHeader.Length - 1
                If Data(i) <> DataHeader(i) Then
                    isData = False
                End If
            Next
            If Not isPollReply And Not isData Then Exit Sub 'Return If Neither Bytes Match First 4
            If isData Then
                Dim Universe As Byte = Data(4)
                Dim DMX(511) As Byte
                ' Always copies 512 bytes from offset 9. A data packet shorter than 521 bytes
                ' therefore throws here and is dropped by the catch below.
                Buffer.BlockCopy(Data, 9, DMX, 0, 512)

                RaiseEvent DMX_Recieved(Universe, DMX)
            End If

            If isPollReply Then
                ' A reply type of 0 gets the 5-byte acknowledge, and any other value gets the full
                ' 29-byte reply.
                If Data(4) = CByte(0) Then 'Check to Send Full or ACK Poll
                    'Send ACK
                    Acknowledge()
                Else
                    'Send Full Poll Reply
                    PollReply()
                End If
            End If

        Catch ex As Exception
            'This safegaurds that this thread won't crash
            'This can rarely happen on stream close, and we do not need to handle the error in that case. 
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Compares only first.Length elements, so second must be at least that long.
    ''' </summary>
    Private Function ArraysEqual(ByVal first As Byte(), ByVal second As Byte()) As Boolean
        For i As Integer = 0 To first.Length - 1
            If first(i) <> second(i) Then
                Return False
            End If
        Next
        Return True
    End Function
#End Region 'Private Methods

#Region " UDP Methods "

    Private Sub UDP_Send(ByVal Host As String, ByVal Port As Integer, ByVal Data As Byte())
        Try
            ' Connect fixes the default destination, so Send can go without an endpoint.
            UDP_Client.Connect(Host, Port)
            UDP_Client.Send(Data, Data.Length)

            ' The address lookup runs at most about once every 3 seconds rather than on every
            ' frame. When the interface's IPv4 address has changed, the client is rebound.
            If netCheckDelay.ElapsedMilliseconds > 3000 AndAlso GetLocalIPv4(NetworkInterface) <> currentIPAddress Then
                initializeUDPClient(NetworkInterface)
                netCheckDelay.Restart()
            End If

            ' The check timer starts after the first successful send, so the first address check
            ' comes more than 3 seconds later.
            If Not netCheckDelay.IsRunning Then netCheckDelay.Start()
        Catch ex As Exception
            RaiseEvent NetworkError(ex.ToString)
            ' After any send failure the client is rebuilt, so the next send uses a fresh socket.
            initializeUDPClient(NetworkInterface)
        End Try
    End Sub
    Private Sub UDP_Listen(ByVal Port As Integer)
        Try
            UDP_Server = New UdpClient(CInt(Port))


            RecieveThread = New Thread(New ThreadStart(AddressOf UDP_Recieve))
            ' As a background thread, it doesn't keep the process alive at exit.
            RecieveThread.IsBackground = True
            RecieveThread.Start()

        Catch ex As Exception
            ' Nothing handles NetworkError, so a port that can't be bound is written to the log.
            Log.logError(ex.Message, ex.StackTrace)
            RaiseEvent NetworkError(ex.ToString)
        End Try
    End Sub

    Private Sub UDP_Recieve()
        ' Only the first address in the host's DNS entry is used. Datagrams from that address,
        ' such as this node's own looped-back broadcasts, are ignored below.
        Dim LocalIP As String = CType(Dns.GetHostByName(Dns.GetHostName).AddressList.GetValue(0), IPAddress).ToString

        ' The loop never exits. Each failed receive raises NetworkError and the loop tries again.
        Do
            Try
                Dim endpoint As New IPEndPoint(IPAddress.Broadcast, 0)
                Dim data As Byte() = UDP_Server.Receive(endpoint)

                If LocalIP.ToString() <> endpoint.Address.ToString Then RaiseEvent DataArrival(data)
                Thread.Sleep(0)
            Catch ex As Exception
                RaiseEvent NetworkError(ex.ToString)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The server socket is closed before the thread is aborted, so a Receive call that is blocked
    ''' gets unblocked.
    ''' </summary>
    Private Sub CloseSocket()
        Try
            If Not IsNothing(UDP_Server) Then UDP_Server.Close()
            If Not IsNothing(UDP_Server) Then RecieveThread.Abort()
        Catch ex As Exception
            RaiseEvent NetworkError(ex.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' The parameter is a MAC string that GetLocalIPv4 resolves. With no match the client is
    ''' unbound; otherwise it is bound to that IPv4 address on DefaultPort. Storing currentIPAddress
    ''' is what lets UDP_Send detect a later change.
    ''' </summary>
    Private Sub initializeUDPClient(macAddress As String)
        Dim ipAddress As String = GetLocalIPv4(macAddress)

        ' UDP_Client is created when its field is initialised, so closing it is valid on the first
        ' call too.
        UDP_Client.Close()
        If ipAddress = "" Then
            UDP_Client = New UdpClient()
        Else
            Dim localEndPoint As New IPEndPoint(System.Net.IPAddress.Parse(ipAddress), DefaultPort)
            UDP_Client = New UdpClient(localEndPoint)
        End If
        currentIPAddress = ipAddress
    End Sub

    ''' <summary>
    ''' Locates the ip4 ip address for a given mac address
    ''' </summary>
    ''' <param name="macAddress">the mac you wish to translated</param>
    ''' <returns>the ip or "" if not found</returns>
    ''' <remarks></remarks>
    Public Function GetLocalIPv4(macAddress As String) As String
        Dim ipAddress As String = ""

        ' Nothing or an empty MAC returns "" without enumerating interfaces.
        If macAddress IsNot Nothing AndAlso macAddress <> "" Then
            Dim interfaces As NetworkInformation.NetworkInterface() = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            For Each interf In interfaces
                ' Only interfaces that are up are considered. If several IPv4 addresses match, the
                ' last one enumerated is returned.
                If interf.GetPhysicalAddress().ToString = macAddress And interf.OperationalStatus = OperationalStatus.Up Then
                    For Each ip As UnicastIPAddressInformation In interf.GetIPProperties().UnicastAddresses
                        If ip.Address.AddressFamily = AddressFamily.InterNetwork Then
                            ipAddress = ip.Address.ToString()
                        End If
                    Next
                End If
            Next
        End If

        Return ipAddress
    End Function

#End Region ' UDP Methods

#Region " My Byte Methods "
    'Gets the most significant byte
    Private Function HiByte(ByVal wParam As Integer) As Byte
        ' Integer division by 256, then a mask to the low 8 bits. For example, 512 gives 2.
        HiByte = CByte((wParam \ &H100&) And &HFF&)
    End Function

    Private Function LoByte(ByVal wParam As Integer) As Byte
        LoByte = CByte(wParam And &HFF&)
    End Function


    Private Function MakeInt16(ByVal lsb As Byte, ByVal msb As Byte) As Short
        ' The msb is shifted into the high byte. For example, msb 2 and lsb 0 give 512.
        Return (CShort(msb) << 8) + lsb
    End Function

#End Region 'My Byte Methods

#Region " Structs "
    'Don't need two so I'll copy from the DMX base class

    Public Delegate Sub DMX_RecievedEventHandler(ByVal Universe As Integer, ByVal DMX As Byte())
    Private Delegate Sub NetworkErrorEventHandler(ByVal ErrorStr As String)

    Private Delegate Sub DataArrivalEventHandler(ByVal data As Byte())
#End Region 'Structs

End Class
