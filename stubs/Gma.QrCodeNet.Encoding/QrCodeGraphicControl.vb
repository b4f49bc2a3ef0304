' Stand-in for the QrCode.Net library's QrCodeGraphicControl and the enums it takes (the library
' is not served here). QRCoder computes the code for the control's Text; the control draws it,
' dark modules on white, as large as fits.
Imports QRCoder

Namespace Gma.QrCodeNet.Encoding

    Public Enum ErrorCorrectionLevel
        L
        M
        Q
        H
    End Enum

End Namespace

Namespace Gma.QrCodeNet.Encoding.Windows.Render

    ''' <summary>
    ''' The light margin around the code, in modules.
    ''' </summary>
    Public Enum QuietZoneModules
        Zero = 0
        Two = 2
        Four = 4
    End Enum

End Namespace

Namespace Gma.QrCodeNet.Encoding.Windows.Forms

    Public Class QrCodeGraphicControl
        Inherits Control

        ''' <summary>
        ''' QRCoder's matrix has a quiet zone of this many modules on each side.
        ''' </summary>
        Private Const GeneratedQuietZone As Integer = 4

        Private level As ErrorCorrectionLevel = ErrorCorrectionLevel.M
        Private quietZone As Render.QuietZoneModules = Render.QuietZoneModules.Two
        Private matrix As List(Of BitArray)

        Public Sub New()
            ResizeRedraw = True
            DoubleBuffered = True
            Encode()
        End Sub

        Public Property ErrorCorrectLevel As ErrorCorrectionLevel
            Get
                Return level
            End Get
            Set(value As ErrorCorrectionLevel)
                level = value
                Encode()
            End Set
        End Property

        Public Property QuietZoneModule As Render.QuietZoneModules
            Get
                Return quietZone
            End Get
            Set(value As Render.QuietZoneModules)
                quietZone = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Encode()
        End Sub

        Private Sub Encode()
            Dim eccLevel As QRCodeGenerator.ECCLevel
            Select Case level
                Case ErrorCorrectionLevel.L
                    eccLevel = QRCodeGenerator.ECCLevel.L
                Case ErrorCorrectionLevel.Q
                    eccLevel = QRCodeGenerator.ECCLevel.Q
                Case ErrorCorrectionLevel.H
                    eccLevel = QRCodeGenerator.ECCLevel.H
                Case Else
                    eccLevel = QRCodeGenerator.ECCLevel.M
            End Select
            Using generator As New QRCodeGenerator()
                matrix = generator.CreateQrCode(Text, eccLevel).ModuleMatrix
            End Using
            Invalidate()
        End Sub

        ''' <summary>
        ''' Draws the code with its quiet zone in the top left corner, each module a whole number
        ''' of pixels.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim skip As Integer = GeneratedQuietZone - quietZone
            Dim count As Integer = matrix.Count - 2 * skip
            Dim moduleSize As Integer = Math.Max(1, Math.Min(ClientSize.Width, ClientSize.Height) \ count)
            e.Graphics.FillRectangle(Brushes.White, 0, 0, count * moduleSize, count * moduleSize)
            For row As Integer = 0 To count - 1
                For column As Integer = 0 To count - 1
                    If matrix(row + skip)(column + skip) Then
                        e.Graphics.FillRectangle(Brushes.Black, column * moduleSize, row * moduleSize, moduleSize, moduleSize)
                    End If
                Next
            Next
        End Sub

    End Class

End Namespace
