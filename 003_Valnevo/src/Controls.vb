''' <summary>
''' Provides two composite controls that own child controls: a hue and saturation color wheel with a
''' brightness fader and a color swatch, and a tempo control that pairs a scrub field with a tap
''' button. The wheel draws its disc once into a cached bitmap by writing raw BGRA bytes between
''' LockBits and UnlockBits, and scales that bitmap into the square area above the fader on each
''' draw. Mouse clicks map screen points back to bitmap pixels. The picked pixel, scaled by the
''' fader value, becomes SelectedColor and raises ColorChanged. SetColor works the other way,
''' searching the bitmap for the pixel nearest a given color. The tempo control times taps with a
''' stopwatch, averages the intervals into beats per minute and pushes a scaled value into the scrub
''' child.
''' </summary>
Public Class ColorWheelControl
    Inherits Valnevo.BaseControl

    Public bgColor As Color = Color.Gray
    ''' <summary>
    ''' lastSelected is a position in colorMap pixels, not in screen coordinates: draw divides it by
    ''' the bitmap-to-screen scale to place the marker, and the resize handler rescales it when the
    ''' bitmap is rebuilt.
    ''' </summary>
    Private buttonDown As Boolean = False, colorMap As Bitmap, lastSelected As Point
    Private sz As Size
    ''' <summary>
    ''' sz, bytes, rect, rgbValues and bmpData are scratch state shared by initImage, setPixel and
    ''' closeImage, and are valid only between initImage and closeImage.
    ''' </summary>
    Private bytes As Integer
    Private rect As Rectangle
    Private rgbValues As Byte()
    Private bmpData As System.Drawing.Imaging.BitmapData
    ''' <summary>
    ''' offset and maxSize are recomputed on every draw, and the mouse handlers use the values left
    ''' by the most recent draw; distance is the wheel radius in bitmap pixels, where the inward
    ''' search in getColorFromPoint starts.
    ''' </summary>
    Private offset As PointF, maxSize As Integer, distance As Integer
    ''' <summary>
    ''' faderRegion is the fraction of height kept at the bottom for the fader and swatch; for a
    ''' height of 200 the wheel area is 160 and the strip is 40.
    ''' </summary>
    Private border As Integer = 5, faderRegion As Double = 0.2
    Private selectedGroups As List(Of Group)
    ''' <summary>
    ''' Values arriving through this gate are copied straight into SelectedColor by
    ''' SelectedColor_ValueChanged.
    ''' </summary>
    Public WithEvents ColorGate As New Gate(Of Color)(33)
    Private lastPos As Point
    Private WithEvents brightnessFader As FaderControl
    Private isBrightnessFaderClick As Boolean
    Private controlMouseDown As Boolean = False

    Public Event ColorChanged(ByVal c As Color)

    Public Property SelectedColor As Color
        Get
            Return _selectedColor
        End Get
        Set(value As Color)
            _selectedColor = value
            ' The setter only repaints this control's rectangle on the parent; it does not raise
            ' ColorChanged, which only getColorFromPoint raises.
            Parent.Invalidate(Bounds)
        End Set
    End Property

    Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)
        brightnessFader = New FaderControl(Parent, Me.BindingPath.Append("Brightness"))
        brightnessFader.tooltip = "Color brightness."
        uiControls.Add(brightnessFader)
    End Sub

    Public Overrides Sub ControlLayout()
        ' Worked example with X=Y=0, width 100, height 200 and border 5: the fader sits at (5,
        ' 170) and is 80 wide and 40-15 = 25 high.
        brightnessFader.Bounds = New Rectangle(X + border, Y + CInt(Height * (1 - faderRegion)) + border * 2, CInt(Width * 0.8), CInt(Height * faderRegion) - border * 3)
    End Sub

    Public Overrides Sub draw(gr As System.Drawing.Graphics)
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim cHeight As Integer = Height * (1 - faderRegion)
        Dim cWidth As Integer = Width - border * 2
        ' The bitmap is normally rebuilt by the Resized handler; this builds it lazily only when
        ' none exists yet.
        If IsNothing(colorMap) Then
            buildColorMap(Math.Min(cHeight, cWidth))
        End If
        gr.FillRectangle(uiElements.PanelDim, New Rectangle(X, Y + CInt(Height * (1 - faderRegion)) + border, Width, CInt(Height * faderRegion)))
        Using swatchBrush As New SolidBrush(SelectedColor)
            ' The swatch fills the space right of the fader, Width minus the fader width minus
            ' three borders wide, and is painted with the current SelectedColor.
            uiElements.addRoundedRectangle(New Rectangle(brightnessFader.Bounds.Right + border, brightnessFader.Bounds.Y, Width - (brightnessFader.Bounds.Width + border * 3), brightnessFader.Bounds.Height), gr, swatchBrush)
        End Using

        If cHeight > cWidth Then
            maxSize = cWidth
        Else
            maxSize = cHeight
        End If
        ' Centers the square wheel horizontally and vertically within the upper region, then
        ' shifts it down by half a border; for width 100 and height 200, maxSize is 90 and offset
        ' is (5, 35+2).
        offset = New PointF(X + (Width - maxSize) / 2, Y + CInt(Height * (1 - faderRegion) - maxSize) / 2 + CInt(border * 0.5))

        ' The bitmap was built at min(cHeight, cWidth), so it is normally drawn at its own size,
        ' and the mouse mapping scale is 1.
        gr.DrawImage(colorMap, offset.X, offset.Y, maxSize, maxSize)
        If Hold Then
            Using holdPen As New Pen(uiElements.HoldNormal, 5)
                gr.DrawEllipse(holdPen, offset.X, offset.Y, maxSize, maxSize)
            End Using
        End If
        Using rimPen As New Pen(uiElements.ContentDim, 4)
            gr.DrawEllipse(rimPen, offset.X, offset.Y, maxSize, maxSize)
        End Using
        gr.DrawEllipse(Pens.Black, offset.X, offset.Y, maxSize, maxSize)

        ' The marker is drawn only when both coordinates are positive, so the default (0,0) and
        ' any selection in row or column 0 show no marker.
        If lastSelected.Y > 0 And lastSelected.X > 0 Then
            ' Converts bitmap coordinates to screen coordinates by dividing by the
            ' bitmap-to-screen ratio, then subtracts 3 to center the 6x6 box on the point.
            gr.DrawRectangle(Pens.Black, New Rectangle(New Point(CInt(lastSelected.X / (colorMap.Width / maxSize) - 3) + CInt(offset.X), CInt(lastSelected.Y / (colorMap.Height / maxSize) - 3) + CInt(offset.Y)), New Size(6, 6)))
        End If
        MyBase.draw(gr)
    End Sub

    ''' <summary>
    ''' Fills the disc ring by ring: for each radius it steps the angle by 360/(2πr) degrees, about
    ''' one pixel of arc per step. At radius 0 the step is infinite, so the center is written once.
    ''' </summary>
    Private Sub buildColorMap(ByVal diameter As Integer)
        ' A Bitmap cannot be created with zero size, so tiny layouts still get a 1x1 map.
        If diameter < 1 Then
            diameter = 1
        End If
        Try
            ' res is diameter/100, so 100*(res/2) is just the radius; a diameter of 90 gives res
            ' 0.9 and radius 45.
            Dim res As Double = diameter / 100
            If Not IsNothing(colorMap) Then colorMap.Dispose()
            colorMap = New Bitmap(diameter, diameter)

            SyncLock colorMap
                initImage()
                Dim colorCenter As New Point(colorMap.Width / 2, colorMap.Height / 2)
                Dim angleConst As Double = 2 * Math.PI / 360
                Dim x As Integer, y As Integer
                Dim colorAt As Color
                distance = (100 * (res / 2))
                For radialDist As Double = 0 To (100 * (res / 2))
                    Dim inc As Double = 360 / (Math.PI * (2 * radialDist))
                    ' The four quadrant branches all produce (r·cos a, r·sin a); with screen y
                    ' pointing down, hue increases clockwise.
                    For angle As Double = 0 To 360 Step inc
                        If angle < 90 Then
                            x = (radialDist * Math.Cos(angle * angleConst))
                            y = (radialDist * Math.Sin(angle * angleConst))
                        ElseIf angle < 180 Then
                            x = -(radialDist * Math.Sin((angle - 90) * angleConst))
                            y = (radialDist * Math.Cos((angle - 90) * angleConst))
                        ElseIf angle < 270 Then
                            x = -(radialDist * Math.Cos((angle - 180) * angleConst))
                            y = -(radialDist * Math.Sin((angle - 180) * angleConst))
                        ElseIf angle < 360 Then
                            x = (radialDist * Math.Sin((angle - 270) * angleConst))
                            y = -(radialDist * Math.Cos((angle - 270) * angleConst))
                        End If
                        Dim h, s, v As Double
                        h = angle / 100
                        ' Saturation rises linearly from 0 at the center to 1 at the rim; with
                        ' radius 45, a ring at 45 gives s = 1.
                        s = (radialDist / 100) / (res / 2)

                        '//HSVtoRGB

                        Dim r As Integer, g As Integer, b As Integer, i As Integer, f As Integer, p As Integer, q As Integer, t As Integer
                        ' Value is fixed at full intensity; brightness is applied later by
                        ' multiplying with the fader value.
                        v = 255

                        If s = 0 Then
                            '//Achromatic (grey)
                            r = v : g = v : b = v
                        Else
                            p = v * (1 - s)
                            ' Each 60-degree sector ramps one channel between p and v. For angle
                            ' 30 at full saturation, p = 0, r = 255, g = 255*0.5 rounded to 128
                            ' and b = 0.
                            Select Case Math.Floor(angle / 60)
                                Case 0 'red/yellow
                                    r = v : g = (v - p) * (angle / 60) + p : b = p
                                Case 1  'yellow/green
                                    r = (v - p) * (1 - (angle Mod 60) / 60) + p : g = v : b = p
                                Case 2  'green/cyan
                                    r = p : g = v : b = (v - p) * ((angle Mod 60) / 60) + p
                                Case 3  'cyan/blue
                                    r = p : g = (v - p) * (1 - (angle Mod 60) / 60) + p : b = v
                                Case 4  'blue/magenta
                                    r = (v - p) * ((angle Mod 60) / 60) + p : g = p : b = v
                                Case 5  'magenta/red
                                    r = v : g = p : b = (v - p) * (1 - (angle Mod 60) / 60) + p
                            End Select
                        End If
                        colorAt = Color.FromArgb(r, g, b)
                        ' Each point is also written one row lower, which thickens every ring
                        ' vertically.
                        setPixel(New Point(colorCenter.X + x, colorCenter.Y + y), colorAt)
                        setPixel(New Point(colorCenter.X + x, (colorCenter.Y + y) + 1), colorAt)
                    Next
                Next
                ' Copies the buffer back and unlocks the bitmap; this must pair with initImage
                ' before the bitmap is drawn or read with GetPixel.
                closeImage()
            End SyncLock
        Catch ex As Exception
            ' On failure the error is logged and the bitmap is unlocked so that it stays usable.
            Log.logError(ex.Message, ex.StackTrace)
            closeImage()
        End Try
    End Sub
    Private Sub initImage()
        sz = New Size(colorMap.Width, colorMap.Height)
        ' Four bytes per pixel matches the 32bpp ARGB format of a new Bitmap; a 90x90 map needs
        ' 32400 bytes.
        bytes = sz.Width * sz.Height * 4
        rect = New Rectangle(0, 0, sz.Width, sz.Height)
        ReDim rgbValues(bytes - 1)

        ' The copy assumes the stride equals width*4, which holds for this 32-bit format.
        bmpData = colorMap.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, colorMap.PixelFormat)
        System.Runtime.InteropServices.Marshal.Copy(bmpData.Scan0, rgbValues, 0, rgbValues.Length)
    End Sub

    Private Sub closeImage()
        System.Runtime.InteropServices.Marshal.Copy(rgbValues, 0, bmpData.Scan0, rgbValues.Length)
        colorMap.UnlockBits(bmpData)
    End Sub

    Private Sub setPixel(ByVal pt As Point, ByVal clr As Color)
        ' Bytes are stored B, G, R, A per pixel; point (2,1) in a 90-wide map starts at (90+2)*4 =
        ' 368. Pixels never written keep zero alpha, which getColorFromPoint treats as outside the
        ' disc.
        Dim address As Integer = (pt.Y * sz.Width + pt.X) * 4
        If address < rgbValues.Length Then
            rgbValues(address) = clr.B
            rgbValues(address + 1) = clr.G
            rgbValues(address + 2) = clr.R
            rgbValues(address + 3) = clr.A
        End If
    End Sub

    Private Sub uiColorWheel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Bounds.Contains(e.Location) And Enabled And Visible Then
            Dim clickPoint As PointF = e.Location
            ' Only presses in the wheel region pick a color; presses in the strip below are left
            ' to the fader.
            If clickPoint.Y < Y + Height * (1 - faderRegion) Then
                ' Makes the point relative to the drawn wheel's top-left corner, the coordinate
                ' space getColorFromPoint expects.
                clickPoint.X = clickPoint.X - offset.X
                clickPoint.Y = clickPoint.Y - offset.Y
                getColorFromPoint(clickPoint)
                Parent.Invalidate(Bounds)
                ' Enables drag tracking in MouseMove until the global mouse-up clears it.
                controlMouseDown = True
            End If
        End If
    End Sub

    Private Sub uiColorWheel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Dragging updates the color only while the left button is held, the press began on the
        ' wheel, and the fader is not being dragged.
        If e.Button = Windows.Forms.MouseButtons.Left And Not isBrightnessFaderClick And controlMouseDown Then
            Dim clickPoint As PointF = e.Location
            clickPoint.X = clickPoint.X - offset.X
            clickPoint.Y = clickPoint.Y - offset.Y
            getColorFromPoint(clickPoint)
        End If
        ' The tooltip and repaint run only when the pointer has actually moved.
        If lastPos <> e.Location Then
            Dim r As String = ""
            Dim g As String = ""
            Dim b As String = ""
            Select Case uiElements.currentValueMode
                Case uiElements.ValueMode.Value_Percent
                    ' Percent mode floors the channel ratio; R=128 gives 50%.
                    r = Math.Floor((SelectedColor.R / 255) * 100).ToString + "%"
                    g = Math.Floor((SelectedColor.G / 255) * 100).ToString + "%"
                    b = Math.Floor((SelectedColor.B / 255) * 100).ToString + "%"
                Case uiElements.ValueMode.Value_8_Bit
                    r = SelectedColor.R.ToString
                    g = SelectedColor.G.ToString
                    b = SelectedColor.B.ToString
                Case uiElements.ValueMode.Value_16_Bit
                    ' 16-bit mode multiplies by 256, so 255 shows as 65280.
                    r = (SelectedColor.R * 256).ToString
                    g = (SelectedColor.G * 256).ToString
                    b = (SelectedColor.B * 256).ToString
            End Select

            ' The tooltip text changes only over the wheel's bounding square and keeps its
            ' previous text elsewhere.
            If New Rectangle(offset.X, offset.Y, maxSize, maxSize).Contains(e.Location) Then
                tooltip = "R:" + r + vbCrLf + "G:" + g + vbCrLf + "B:" + b
            End If
            lastPos = e.Location
            Parent.Invalidate(Bounds)
        End If
    End Sub

    ''' <summary>
    ''' Handling the global mouse-up ends a drag even when the button is released outside the
    ''' control.
    ''' </summary>
    Private Sub uiColorWheel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.GlobalMouseUp
        If Enabled And Visible Then
            If isBrightnessFaderClick Then
                isBrightnessFaderClick = False
            End If
        End If
        controlMouseDown = False
    End Sub

    Private Sub uiColorWheel_Resized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resized
        Dim cHeight As Integer = Height * (1 - faderRegion)
        Dim cWidth As Integer = Width - border * 2
        If Not IsNothing(colorMap) Then
            ' Rescales the marker to the new bitmap size before the bitmap is replaced; going from
            ' 90 to 180 pixels moves (45,45) to (90,90). The Max(1, …) matches the clamp in
            ' buildColorMap.
            lastSelected.X = lastSelected.X * (Math.Max(1, Math.Min(cHeight, cWidth)) / colorMap.Width)
            lastSelected.Y = lastSelected.Y * (Math.Max(1, Math.Min(cHeight, cWidth)) / colorMap.Height)
        End If
        buildColorMap(Math.Min(cHeight, cWidth))
        Layout()
        Parent.Invalidate(Bounds)
    End Sub

    Private Sub brightnessFader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles brightnessFader.MouseDown
        ' Set so that mouse moves during a fader drag do not also drag the wheel selection.
        isBrightnessFaderClick = True
    End Sub

    Private Sub faderValChanged(ByVal sender As Object, ByVal value As Double) Handles brightnessFader.ValueChanged
        ' Re-reads the pixel at lastSelected with the new brightness; getColorFromPoint scales its
        ' argument by colorMap.Width/maxSize, which is 1 when the map was built at the drawn size.
        getColorFromPoint(lastSelected)
        Parent.Invalidate(Bounds)
    End Sub

    ''' <summary>
    ''' Takes channels on a 0–65535 scale: the largest channel over 65535, clamped to 1, becomes the
    ''' fader value. Each channel is divided by that brightness before the wheel is searched. For
    ''' r=32768, g=16384, b=0, the brightness is about 0.5, and about 65535 and 32767 pass through
    ''' Common.toInt8.
    ''' </summary>
    Public Sub SetColor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        Dim highest As Integer
        ' On ties the later checks win, so equal channels end up taking b.
        If r >= g And r >= b Then
            highest = r
        End If
        If g >= r And g >= b Then
            highest = g
        End If
        If b >= r And b >= g Then
            highest = b
        End If
        ' With Hold set, an all-zero color still takes this branch, giving a fader value of 0 and
        ' the white point, so black is kept instead of being reset to white.
        If (r + g + b > 0 Or Hold) Then
            Dim max As Double
            max = highest / &HFFFF
            If max > 1 Then
                max = 1
            End If
            brightnessFader.setValueSilently(max)
            If (r + g + b > 0) Then
                lastSelected = getPointFromColor(Common.toInt8(CInt(r / max)), Common.toInt8(CInt(g / max)), Common.toInt8(CInt(b / max)))
            Else
                lastSelected = getPointFromColor(255, 255, 255)
            End If
            ' SelectedColor is set without raising ColorChanged.
            SelectedColor = Color.FromArgb(Common.toInt8(r), Common.toInt8(g), Common.toInt8(b))
        Else
            brightnessFader.setValueSilently(1)
            lastSelected = getPointFromColor(255, 255, 255)
            SelectedColor = Color.White
        End If
        Parent.Invalidate(Bounds)
    End Sub

    ''' <summary>
    ''' Scans the map column by column, using GetPixel on each pixel, for the smallest sum of
    ''' absolute RGB differences; the first minimum found wins, an exact match returns at once, and
    ''' with no map the result is (0,0).
    ''' </summary>
    Private Function getPointFromColor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Point
        Dim newPt As New Point
        Dim tmp As Color
        ' The starting bound is above the largest possible difference, 765, so the first pixel is
        ' always accepted.
        Dim factor As Integer = 10000
        If Not IsNothing(colorMap) Then
            For i As Integer = 0 To colorMap.Width - 1
                For o As Integer = 0 To colorMap.Height - 1
                    If i < colorMap.Width And o < colorMap.Height Then
                        tmp = colorMap.GetPixel(i, o)
                        Dim dif = Math.Abs(r - tmp.R) + Math.Abs(g - tmp.G) + Math.Abs(b - tmp.B)
                        If dif < factor Then
                            factor = dif
                            Dim closestColor As Color = Color.FromArgb(tmp.R, tmp.G, tmp.B)
                            newPt.X = i
                            newPt.Y = o
                            If factor = 0 Then
                                Return newPt
                            End If
                        End If
                    End If
                Next
            Next
        End If
        Return newPt
    End Function

    Private Sub getColorFromPoint(ByVal e As PointF)
        ' Maps the wheel-relative point to bitmap pixels and clamps it into range; negative
        ' coordinates clamp to 1.
        Dim mapPos As Point = New Point(e.X * (colorMap.Width / maxSize), e.Y * (colorMap.Height / maxSize))
        If mapPos.X >= colorMap.Width Then
            mapPos.X = colorMap.Width - 1
        ElseIf mapPos.X < 0 Then
            mapPos.X = 1
        End If
        If mapPos.Y >= colorMap.Height Then
            mapPos.Y = colorMap.Height - 1
        ElseIf mapPos.Y < 0 Then
            mapPos.Y = 1
        End If
        Dim clr As Color = colorMap.GetPixel(mapPos.X, mapPos.Y)
        ' Opaque pixels lie on the disc; transparent ones are corners outside it.
        If clr.A > 0 Then
            lastSelected = mapPos
            ' Clamps the fader value to 0..1 so scaled channels stay within 0..255.
            If brightnessFader.Value > 1 Then
                brightnessFader.Value = 1
            End If
            If brightnessFader.Value < 0 Then
                brightnessFader.Value = 0
            End If
            SelectedColor = Color.FromArgb(clr.R * (brightnessFader.Value), clr.G * (brightnessFader.Value), clr.B * (brightnessFader.Value))
            RaiseEvent ColorChanged(SelectedColor)
            Parent.Invalidate(Bounds)
        Else
            ' Outside the disc, walks inward along the line from the center toward the click,
            ' starting at the rim radius and moving one pixel per step until it reaches an opaque
            ' pixel.
            Dim dist As Integer = distance
            Dim testPt As Point
            Dim newClr As Color = clr
            While newClr.A <= 0
                Dim angle As Double
                ' The branch sign puts testPt on the same side of the center as the click:
                ' positive offsets when the click is below the center, negated ones when it is
                ' above.
                If ((colorMap.Height / 2) - mapPos.Y) < 0 Then
                    angle = System.Math.Atan((colorMap.Width / 2 - mapPos.X) / (colorMap.Height / 2 - mapPos.Y))
                    testPt = New Point(dist * System.Math.Sin(angle), dist * System.Math.Cos(angle)) + New Size(colorMap.Width / 2, colorMap.Height / 2)
                Else
                    angle = System.Math.Atan((colorMap.Width / 2 - mapPos.X) / (colorMap.Height / 2 - mapPos.Y))
                    testPt = New Point(-(dist * System.Math.Sin(angle)), -(dist * System.Math.Cos(angle))) + New Size(colorMap.Width / 2, colorMap.Height / 2)
                End If
                ' The pixel is read only when testPt is below the bitmap's width and height.
                If testPt.X < colorMap.Width And testPt.Y < colorMap.Height Then
                    newClr = colorMap.GetPixel(testPt.X, testPt.Y)
                End If
                dist -= 1
            End While

            ' The marker moves to the disc pixel found, not to the click position.
            lastSelected = testPt
            SelectedColor = Color.FromArgb(newClr.R * (brightnessFader.Value), newClr.G * (brightnessFader.Value), newClr.B * (brightnessFader.Value))
            RaiseEvent ColorChanged(SelectedColor)
            Parent.Invalidate(Bounds)
        End If
    End Sub

    ''' <summary>
    ''' Values from ColorGate update the swatch and wheel without raising ColorChanged.
    ''' </summary>
    Private Sub SelectedColor_ValueChanged(ByVal sender As Object, ByVal e As Color) Handles ColorGate.ValueChanged
        SelectedColor = e
    End Sub

    Private _selectedColor As Color
    Private _hold As Boolean

    ''' <summary>
    ''' A change repaints the control; draw shows a ring while it is set, and SetColor uses it to
    ''' keep black as black.
    ''' </summary>
    Property Hold() As Boolean
        Get
            Return _hold
        End Get
        Set(value As Boolean)
            If _hold <> value Then
                _hold = value
                Parent.Invalidate(Bounds)
            End If
        End Set
    End Property
End Class

''' <summary>
''' Composite tempo editor: a scrub field beside a square tap button, both bound under this
''' control's path.
''' </summary>
Public Class TempoControl
    Inherits Valnevo.DoubleValueControl
    Dim buttonDown As Boolean = False
    WithEvents scrub As ScrubControl
    WithEvents tap As ButtonControl
    ''' <summary>
    ''' Measures the time since the previous tap and also drives the tap highlight that lasts two
    ''' seconds.
    ''' </summary>
    Dim sw As Stopwatch = New Stopwatch
    ''' <summary>
    ''' Tap intervals in milliseconds: left-button taps are stored positive and other buttons
    ''' negative, and switching the sign clears the list.
    ''' </summary>
    Dim tapList As List(Of Long) = New List(Of Long)

    Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)
        scrub = New ScrubControl(Parent, Me.BindingPath.Append("Scrub"))
        tap = New ButtonControl(Parent, Me.BindingPath.Append("Tap"))
        uiControls.Add(tap)
        uiControls.Add(scrub)
        tap.Name = "Tap"
        Layout()
    End Sub

    Public Overrides Sub draw(gr As System.Drawing.Graphics)
        MyBase.draw(gr)
        ' Keeps the scrub display in step with Value on every repaint.
        scrub.setValueSilently(Value)
        ' After two seconds without a tap, the stopwatch is stopped, so the next tap starts a new
        ' sequence instead of recording an interval.
        If sw.IsRunning And sw.Elapsed.TotalSeconds < 2 Then
            Using tapPen As New Pen(uiElements.ControlSelect, 1)
                uiElements.addRoundedRectangle(tap.Bounds, gr, Brushes.Transparent, tapPen)
            End Using
        ElseIf sw.Elapsed.TotalSeconds >= 2 Then
            sw.Stop()
        End If
    End Sub

    Public Overrides Sub ControlLayout()
        MyBase.ControlLayout()
        scrub.Name = Name
        Dim padding As Integer = 3
        ' The scrub takes the width minus a square for the tap button; for width 120, height 20
        ' and padding 3, the scrub is 97 wide and the tap is a 20x20 square at X+100.
        scrub.Bounds = New Rectangle(X, Y, Width - (Height + padding), Height)
        tap.Bounds = New Rectangle(scrub.Bounds.Right + padding, Y, Height, Height)
        Parent.Invalidate(Bounds)
    End Sub

    Private Sub uiTempo_Resized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resized
        Layout()
    End Sub

    ''' <summary>
    ''' Commits the scrub value through this control's own apply path.
    ''' </summary>
    Private Sub scrub_ValueApplied(ByVal sender As System.Object, ByVal value As Double) Handles scrub.ValueApplied
        ApplyValue()
    End Sub

    Private Sub scrub_ValueChanged(sender As Object, value As Double) Handles scrub.ValueChanged
        Me.Value = value
    End Sub

    Private Sub tap_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tap.MouseDown
        ' The first tap of a sequence only starts timing, since there is no interval yet.
        If sw.IsRunning Then
            If sw.Elapsed.TotalSeconds > 2 Then
                tapList.Clear()
                sw.Restart()
            ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
                If tapList.Count > 0 Then
                    ' A negative last entry means earlier taps used another button, so the
                    ' sequence restarts.
                    If tapList(tapList.Count - 1) < 0 Then
                        tapList.Clear()
                    End If
                End If
                tapList.Add(sw.ElapsedMilliseconds)
            Else
                If tapList.Count > 0 Then
                    If tapList(tapList.Count - 1) > 0 Then
                        tapList.Clear()
                    End If
                End If
                ' Non-left taps are stored negated, so their average, and the tempo from it, come
                ' out negative.
                tapList.Add(-sw.ElapsedMilliseconds)
            End If
            ' Recomputes the tempo, then restarts the stopwatch so the next entry measures the
            ' next interval.
            If tapList.Count > 0 And sw.Elapsed.TotalSeconds <= 2 Then
                scrub.Value = getTempo()
                sw.Restart()
            End If
        Else
            tapList.Clear()
            sw.Restart()
        End If
    End Sub

    ''' <summary>
    ''' Averages the intervals, converts the average to beats per minute, rounds down to a 0.5 step
    ''' and divides by 120. Intervals of 500 and 520 ms average 510, giving 117.65 bpm, then 117.5,
    ''' then 0.979.
    ''' </summary>
    Private Function getTempo() As Double
        Dim sum As Long
        For Each n As Long In tapList
            sum += n
        Next
        Dim avg As Double = sum / tapList.Count
        Dim bpm As Double = 60 / (avg / 1000)
        Return ((bpm - (bpm Mod 0.5)) / 120)
    End Function

    Private Sub tap_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tap.MouseUp
        ' Releasing the tap button commits whatever tempo the taps produced.
        ApplyValue()
    End Sub
End Class
