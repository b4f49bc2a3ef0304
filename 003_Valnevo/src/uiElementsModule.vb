Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The console's shared look: the brushes, pens and fonts every panel and element draws with, the
''' global value display mode, and the drawing helpers built on them.
''' </summary>
Public Module uiElements

    ''' <summary>
    ''' How values are shown. An element set to Value_None follows currentValueMode. The older ui*
    ''' elements name the same modes Value_8bit/Value_DMX (0-255) and Value_16bit/Value_Normal
    ''' (0-65535).
    ''' </summary>
    Public Enum ValueMode
        Value_None
        Value_Percent
        Value_8_Bit
        Value_16_Bit
        Value_8bit = Value_8_Bit
        Value_16bit = Value_16_Bit
        Value_DMX = Value_8_Bit
        Value_Normal = Value_16_Bit
    End Enum

    ''' <summary>
    ''' The mode that every element left at Value_None shows, so it is never Value_None itself.
    ''' </summary>
    Public currentValueMode As ValueMode = ValueMode.Value_Percent

    ' Panels, from the darkest background up to the header bands.
    Public PanelDim As New SolidBrush(Color.FromArgb(38, 38, 40))
    Public PanelMid As New SolidBrush(Color.FromArgb(50, 50, 53))
    Public PanelLight As New SolidBrush(Color.FromArgb(64, 64, 68))

    ' Content drawn on the panels: outlines, rows, buttons and bright marks.
    Public ContentDark As New SolidBrush(Color.FromArgb(22, 22, 24))
    Public ContentDim As New SolidBrush(Color.FromArgb(72, 72, 76))
    Public ContentMid As New SolidBrush(Color.FromArgb(88, 88, 93))
    Public ContentLight As New SolidBrush(Color.FromArgb(104, 104, 110))
    Public ContentBright As New SolidBrush(Color.FromArgb(170, 170, 176))

    ' Controls: the orange of a selection, its dim form, idle marks, binding highlights and held values.
    Public ControlSelect As New SolidBrush(Color.FromArgb(255, 150, 30))
    Public ControlSelectDim As New SolidBrush(Color.FromArgb(160, 95, 20))
    Public ControlNormal As New SolidBrush(Color.FromArgb(140, 140, 146))
    Public ControlHighlight As New SolidBrush(Color.FromArgb(60, 190, 255))
    Public HoldNormal As New SolidBrush(Color.FromArgb(225, 60, 60))

    Public LightText As New SolidBrush(Color.FromArgb(235, 235, 235))
    Public DarkText As New SolidBrush(Color.FromArgb(20, 20, 20))

    Public Shadow As New Pen(Color.FromArgb(110, 0, 0, 0), 1)
    Public Highlight As New Pen(Color.FromArgb(70, 255, 255, 255), 1)

    Public largeFont As New Font("Arial", 12)
    Public standardFont As New Font("Arial", 8)

    Public us As New Globalization.CultureInfo("en-US")

    ''' <summary>
    ''' Fills a rectangle with 3 px rounded corners, outlines it and writes text in it, by default
    ''' centred in LightText.
    ''' </summary>
    Public Sub addRoundedRectangle(ByVal bounds As Rectangle, ByVal gr As Graphics, ByVal fill As Brush, Optional ByVal outline As Pen = Nothing, Optional ByVal text As String = "", Optional ByVal textBrush As Brush = Nothing, Optional ByVal format As StringFormat = Nothing)
        Dim radius As Integer = 6
        Dim path As New Drawing2D.GraphicsPath
        path.AddArc(bounds.X, bounds.Y, radius, radius, 180, 90)
        path.AddArc(bounds.Right - radius, bounds.Y, radius, radius, 270, 90)
        path.AddArc(bounds.Right - radius, bounds.Bottom - radius, radius, radius, 0, 90)
        path.AddArc(bounds.X, bounds.Bottom - radius, radius, radius, 90, 90)
        path.CloseFigure()

        gr.FillPath(fill, path)
        If Not IsNothing(outline) Then gr.DrawPath(outline, path)

        If Not String.IsNullOrEmpty(text) Then
            If IsNothing(textBrush) Then textBrush = LightText
            If IsNothing(format) Then
                format = New StringFormat
                format.Alignment = StringAlignment.Center
                format.LineAlignment = StringAlignment.Center
            End If
            gr.DrawString(text, standardFont, textBrush, bounds, format)
        End If
    End Sub

    ''' <summary>
    ''' A button drawn in place: selected buttons take the selection colour and dark text.
    ''' </summary>
    Public Sub addButton(ByVal text As String, ByVal bounds As Rectangle, ByVal gr As Graphics, ByVal selected As Boolean)
        If selected Then
            addRoundedRectangle(bounds, gr, ControlSelect, Shadow, text, DarkText)
        Else
            addRoundedRectangle(bounds, gr, ContentLight, Shadow, text, LightText)
        End If
    End Sub

    ''' <summary>
    ''' A horizontal fader for a 0-65535 value, labelled with its name and the value in the given
    ''' mode (Value_None: the current mode).
    ''' </summary>
    Public Sub addFader(ByVal name As String, ByVal bounds As Rectangle, ByVal background As Brush, ByVal value As Integer, ByVal gr As Graphics, ByVal mode As ValueMode)
        If mode = ValueMode.Value_None Then mode = currentValueMode
        Dim fraction As Double = Math.Min(Math.Max(value / 65535, 0), 1)

        gr.FillRectangle(background, bounds)
        gr.FillRectangle(ControlSelectDim, New Rectangle(bounds.X, bounds.Y, CInt(bounds.Width * fraction), bounds.Height))
        gr.DrawRectangle(New Pen(ContentDark, 1), bounds)

        Dim valueText As String
        Select Case mode
            Case ValueMode.Value_8_Bit
                valueText = Math.Floor(fraction * 255).ToString
            Case ValueMode.Value_16_Bit
                valueText = Math.Floor(fraction * 65535).ToString
            Case Else
                valueText = Math.Floor(fraction * 100) & "%"
        End Select
        Dim format As New StringFormat
        format.Alignment = StringAlignment.Center
        format.LineAlignment = StringAlignment.Center
        gr.DrawString(name & " " & valueText, standardFont, LightText, bounds, format)
    End Sub

    ''' <summary>
    ''' Draws the embedded image "Valnevo." + name into bounds: Zoom fits it and centres it, any
    ''' other layout stretches it.
    ''' </summary>
    Public Sub addEmbeddedImage(ByVal name As String, ByVal bounds As Rectangle, ByVal gr As Graphics, Optional ByVal layout As ImageLayout = ImageLayout.Stretch)
        Using image As New Bitmap(Assembly.GetExecutingAssembly.GetManifestResourceStream("Valnevo." & name))
            If layout = ImageLayout.Zoom Then
                Dim ratio As Double = Math.Min(bounds.Width / image.Width, bounds.Height / image.Height)
                Dim size As New Size(CInt(image.Width * ratio), CInt(image.Height * ratio))
                gr.DrawImage(image, New Rectangle(bounds.X + (bounds.Width - size.Width) \ 2, bounds.Y + (bounds.Height - size.Height) \ 2, size.Width, size.Height))
            Else
                gr.DrawImage(image, bounds)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The size of the embedded image "Valnevo." + name, at the origin.
    ''' </summary>
    Public Function getImageBounds(ByVal name As String) As Rectangle
        Using image As New Bitmap(Assembly.GetExecutingAssembly.GetManifestResourceStream("Valnevo." & name))
            Return New Rectangle(Point.Empty, image.Size)
        End Using
    End Function

    ''' <summary>
    ''' The index-th of count hues spread evenly round the colour wheel (indexes past count wrap),
    ''' fully saturated, at the given brightness (0-1).
    ''' </summary>
    Public Function ColorFromInt(ByVal index As Integer, ByVal count As Integer, Optional ByVal brightness As Double = 1) As Color
        Dim hue As Double = (((index Mod count) + count) Mod count) * 6.0 / count
        Dim sector As Integer = CInt(Math.Floor(hue))
        Dim rising As Double = hue - sector
        Dim top As Integer = CInt(255 * brightness)
        Dim up As Integer = CInt(255 * brightness * rising)
        Dim down As Integer = top - up
        Select Case sector
            Case 0 : Return Color.FromArgb(top, up, 0)
            Case 1 : Return Color.FromArgb(down, top, 0)
            Case 2 : Return Color.FromArgb(0, top, up)
            Case 3 : Return Color.FromArgb(0, down, top)
            Case 4 : Return Color.FromArgb(up, 0, top)
            Case Else : Return Color.FromArgb(top, 0, down)
        End Select
    End Function

    ''' <summary>
    ''' "AddValue" gives "Add Value": a space before each capital that follows a small letter or a
    ''' digit.
    ''' </summary>
    Public Function SplitCamelCase(ByVal text As String) As String
        Return Regex.Replace(text, "(?<=[a-z0-9])(?=[A-Z])", " ")
    End Function

End Module
