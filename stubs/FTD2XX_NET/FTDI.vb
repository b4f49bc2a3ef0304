' Stand-in for FTDI's D2XX driver as its .NET wrapper (FTD2XX_NET) shows it, which is not served
' here, and for the two-port USB DMX interfaces it reaches; there is no such hardware either. There
' are no devices unless the environment variable DMX_USB_INTERFACES gives a number N: then devices
' 0 to N-1 are interfaces with two DMX ports. An interface reads the widget messages written to it
' (7E, label, data length LSB and MSB, data, E7): label 6 carries port 1's frame and label 202 port
' 2's, a start code and then the channels. It keeps the last frame of each port and writes its 512
' channels to the file interface<n>-port<p>.dmx (n and p from 1) in the folder that the variable
' DMX_USB_FOLDER names, the temporary folder by default.
Namespace FTD2XX_NET

    Public Class FTDI
        Public Enum FT_STATUS
            FT_OK = 0
            FT_DEVICE_NOT_FOUND = 2
            FT_DEVICE_NOT_OPENED = 3
        End Enum

        Private Shared ReadOnly sendLabels As Byte() = {6, 202}
        Private opened As Integer = -1
        Private ReadOnly frames(1)() As Byte

        ''' <summary>
        ''' Read at every call, so the variable may be set after start-up.
        ''' </summary>
        Public Function GetNumberOfDevices(ByRef devcount As UInteger) As FT_STATUS
            Dim count As Integer
            Integer.TryParse(Environment.GetEnvironmentVariable("DMX_USB_INTERFACES"), count)
            devcount = CUInt(Math.Max(count, 0))
            Return FT_STATUS.FT_OK
        End Function

        Public Function OpenByIndex(index As UInteger) As FT_STATUS
            Dim count As UInteger
            GetNumberOfDevices(count)
            If index >= count Then Return FT_STATUS.FT_DEVICE_NOT_FOUND
            opened = CInt(index)
            Return FT_STATUS.FT_OK
        End Function

        ''' <summary>
        ''' Takes every whole message in the buffer; what is not a send request to a port is passed
        ''' over, as the interface would.
        ''' </summary>
        Public Function Write(dataBuffer As Byte(), numBytesToWrite As Integer, ByRef numBytesWritten As UInteger) As FT_STATUS
            If opened < 0 Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
            Dim i As Integer = 0
            While i + 4 < numBytesToWrite
                Dim length As Integer = dataBuffer(i + 2) Or CInt(dataBuffer(i + 3)) << 8
                Dim port As Integer = Array.IndexOf(sendLabels, dataBuffer(i + 1))
                If dataBuffer(i) = &H7E AndAlso port >= 0 AndAlso length > 0 AndAlso i + 4 + length < numBytesToWrite AndAlso dataBuffer(i + 4 + length) = &HE7 Then
                    Dim frame(511) As Byte
                    Array.Copy(dataBuffer, i + 5, frame, 0, Math.Min(length - 1, 512))
                    keep(port, frame)
                End If
                i += 5 + length
            End While
            numBytesWritten = CUInt(numBytesToWrite)
            Return FT_STATUS.FT_OK
        End Function

        Private Sub keep(port As Integer, frame As Byte())
            If frames(port) IsNot Nothing AndAlso frames(port).SequenceEqual(frame) Then Return
            frames(port) = frame
            Dim folder As String = If(Environment.GetEnvironmentVariable("DMX_USB_FOLDER"), IO.Path.GetTempPath())
            IO.File.WriteAllBytes(IO.Path.Combine(folder, "interface" & (opened + 1) & "-port" & (port + 1) & ".dmx"), frame)
        End Sub

        Public Function Close() As FT_STATUS
            If opened < 0 Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
            opened = -1
            Return FT_STATUS.FT_OK
        End Function
    End Class

End Namespace
