Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation

''' <summary>
''' Sends DMX universes as Art-Net ArtDmx packets over UDP port 6454 to BroadcastAddress, which may
''' also be a single node's address.
''' </summary>
Public Class ArtNet
    Public BroadcastAddress As String = "255.255.255.255"
    Dim DefaultPort As Integer = 6454
    Dim _networkInterface As String
    Dim UDP_Client As New UdpClient With {.EnableBroadcast = True}

    ''' <summary>
    ''' The last frame sent for each universe and the stopwatch time it was sent at.
    ''' </summary>
    Dim lastData As New Dictionary(Of Integer, Byte())
    Dim universeTime As New Dictionary(Of Integer, Long)
    Dim sw As Stopwatch = Stopwatch.StartNew()

    ''' <summary>
    ''' Output passes False and nothing reads Art-Net input, so no listener is started.
    ''' </summary>
    Sub New(ByVal ListenForIncommingData As Boolean)
    End Sub

    ''' <summary>
    ''' The adapter's MAC address as bare hex digits, as in ESPNet. Setting a new value binds the
    ''' sending socket to that adapter's IPv4 address.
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
    ''' Universe is the one-based number the settings show (1 to 32768); the packet carries
    ''' Universe - 1, the 15-bit Art-Net port address. As in ESPNet, changed data is sent at once
    ''' and unchanged data again once more than 1000 ms have passed.
    ''' </summary>
    Public Sub SendDMX(ByVal Universe As Integer, ByVal Data As Byte(), ByVal DataLength As Short)
        Dim last As Byte() = Nothing
        If lastData.TryGetValue(Universe, last) AndAlso last.SequenceEqual(Data) AndAlso sw.ElapsedMilliseconds - universeTime(Universe) <= 1000 Then Exit Sub
        lastData(Universe) = CType(Data.Clone(), Byte())
        universeTime(Universe) = sw.ElapsedMilliseconds

        Dim portAddress As Integer = Universe - 1
        Dim Packet(17 + DataLength) As Byte
        Text.Encoding.ASCII.GetBytes("Art-Net").CopyTo(Packet, 0) ' Byte 7 stays 0, ending the ID.
        Packet(9) = &H50 ' OpCode ArtDmx, &H5000, low byte first
        Packet(11) = 14 ' Protocol version 14, high byte first
        Packet(14) = portAddress And &HFF ' SubUni
        Packet(15) = (portAddress >> 8) And &H7F ' Net
        Packet(16) = DataLength >> 8 ' Length, high byte first
        Packet(17) = DataLength And &HFF
        Buffer.BlockCopy(Data, 0, Packet, 18, DataLength)

        Try
            UDP_Client.Send(Packet, Packet.Length, BroadcastAddress, DefaultPort)
        Catch ex As Exception
            initializeUDPClient(_networkInterface)
        End Try
    End Sub

    ''' <summary>
    ''' With no adapter of that MAC address up, the socket is left unbound and the system chooses
    ''' the interface.
    ''' </summary>
    Private Sub initializeUDPClient(ByVal macAddress As String)
        Dim ip As IPAddress = Nothing
        If macAddress <> "" Then
            For Each nic In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If nic.GetPhysicalAddress().ToString = macAddress And nic.OperationalStatus = OperationalStatus.Up Then
                    For Each address In nic.GetIPProperties().UnicastAddresses
                        If address.Address.AddressFamily = AddressFamily.InterNetwork Then ip = address.Address
                    Next
                End If
            Next
        End If

        UDP_Client.Close()
        If ip Is Nothing Then
            UDP_Client = New UdpClient()
        Else
            UDP_Client = New UdpClient(New IPEndPoint(ip, 0))
        End If
        UDP_Client.EnableBroadcast = True
    End Sub
End Class
