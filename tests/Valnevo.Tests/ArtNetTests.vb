Imports System.Net
Imports System.Net.Sockets

Public Class ArtNetTests
    <Fact>
    Public Sub SendsAnArtDmxPacketToItsAddress()
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 6454))
            listener.Client.ReceiveTimeout = 5000
            Dim art As New ArtNet(False)
            art.BroadcastAddress = "127.0.0.1"
            Dim frame(511) As Byte
            frame(0) = 255
            frame(511) = 7

            art.SendDMX(3, frame, 512)

            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim packet As Byte() = listener.Receive(from)
            Assert.Equal("Art-Net" & vbNullChar, Text.Encoding.ASCII.GetString(packet, 0, 8))
            Assert.Equal(&H5000, packet(8) Or CInt(packet(9)) << 8)
            Assert.Equal(14, CInt(packet(10)) << 8 Or packet(11))
            ' Universe 3 in the settings is Art-Net port address 2.
            Assert.Equal(2, packet(14) Or CInt(packet(15)) << 8)
            Assert.Equal(512, CInt(packet(16)) << 8 Or packet(17))
            Assert.Equal(frame, packet.Skip(18).ToArray())
        End Using
    End Sub
End Class
