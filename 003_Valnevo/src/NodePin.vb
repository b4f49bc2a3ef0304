Imports System.Drawing.Drawing2D
Imports System.Security
Imports System.Xml

''' <summary>
''' Holds various details about an input or output pin for a node. It contains metadata like connected input pins,
''' ids, etc. It also essentially contains the value the pin is sending. Tracking this value here allows us to keep
''' the output values for various nodes more organized because everything is in the pin. This also allows the Node
''' class to have less meaningful values but maintain its interface. It also helps keep the code nice and organized.
''' </summary>
Public Class NodePin
    Public Enum PinDirection
        input
        output
    End Enum

    ''' <summary>
    ''' Valid types for pin values
    ''' </summary>
    Public Enum ValueType
        ''' <summary>
        ''' Save writes these as integers and Load casts them back, so reordering or inserting
        ''' members changes the meaning of saved files. The same holds for PinDirection.
        ''' </summary>
        valInt8
        valInt16
        valDouble
        valColor
        valDynamic
    End Enum

    Private _name As String
    ''' <summary>
    ''' Gets or sets the name of the pin. If the value of the pin is currently being drawn, the function also updates the width of the pin.
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            ' Measurement only happens once the pin has been drawn. Before that, renaming just
            ' stores the name.
            calculateLabelWidth()
        End Set
    End Property
    ''' <summary>
    ''' The unique ID for this pin
    ''' </summary>
    Public Id As System.Guid = System.Guid.NewGuid()
    ''' <summary>
    ''' Specifies if this is an input or output pin
    ''' </summary>
    Public Direction As PinDirection
    ''' <summary>
    ''' Output pins have a list of connected input pins. Otherwise, this list represents the out pin that the input pin is connected to.
    ''' </summary>
    Public ConnectedPins As New List(Of NodePin)

    ''' <summary>
    ''' Used to connect pins during the loading process (when the node object may not yet exist.
    ''' </summary>
    Public PinConnectionID As System.Guid
    ''' <summary>
    ''' Used to ensure that there is only one connection to an input
    ''' </summary>
    Public IsConnected As Boolean = False

    ''' <summary>
    ''' By default, nodes will not process if their inputs don't change in some way. Trigger pins always trigger processing of the node
    ''' regardless of whether the incoming value is different.
    ''' </summary>
    Public AlwaysUpdate As Boolean = False

    ''' <summary>
    ''' This pin's parent node
    ''' </summary>
    Public Parent As Node

    ''' <summary>
    ''' Every format is held as a Double. A colour is its ARGB integer stored in this field.
    ''' </summary>
    Private value As Double
    Private drawing As Boolean = False
    Private _drawValue As Boolean = False
    ''' <summary>
    ''' Gets or sets whether this pin should be displayed along with its value, or just the name.
    ''' </summary>
    Public Property DrawValue As Boolean
        Get
            Return _drawValue
        End Get
        Set(value As Boolean)
            _drawValue = value
            calculateLabelWidth()
        End Set
    End Property

    Public pinFormat As ValueType = ValueType.valInt16
    Public Bounds As RectangleF
    Public LabelBounds As RectangleF
    ''' <summary>
    ''' Stores the precalculated size of the pin's label when it is being drawn in the visual editor.
    ''' </summary>
    Public TextMeasurement As SizeF
    ''' <summary>
    ''' Indicates whether a value has been set to this pin (since the last reset)
    ''' </summary>
    Public IsSet As Boolean = False


    ''' <summary>
    ''' Gets fired when a connection is made to an input, and when a connection is made from an output (connection is made to an input)
    ''' </summary>
    Public Event Connected(p As NodePin)
    ''' <summary>
    ''' Gets fired when an input is disconnected, and when an output is disconnected (disconnect happens on an input)
    ''' </summary>
    ''' <param name="p"></param>
    ''' <remarks></remarks>
    Public Event Disconnected(p As NodePin)
    Public Event Processed(p As NodePin, v As Double)

    Public Sub New(ByVal name As String, ByVal [parent] As Node, ByVal direction As PinDirection)
        Me.Parent = [parent]
        Me.Name = name
        Me.Direction = direction
    End Sub

    ''' <summary>
    ''' The bitmap exists only to obtain a Graphics object for measuring text. A colour value
    ''' reserves a fixed 32x32 in place of a measured string.
    ''' </summary>
    Private Sub calculateLabelWidth()
        'If this node is to be drawn, we need to store the size of the labels as they are known now so that we don't have to measure them every time
        'we draw the pin. That is a waste of time.
        If drawing Then
            'First measure the actual value in the pin
            Dim tmpBmp As New Bitmap(300, 300)
            Dim g As Graphics = Graphics.FromImage(tmpBmp)
            Dim nameSize As SizeF = g.MeasureString(Name, uiElements.standardFont)
            Dim valueSize As SizeF
            'Now check to see if the pin value is color data, in that case we won't measure the value string or the size it would take up, but will instead
            'store a value equal to a small icon in its place
            If pinFormat = ValueType.valColor Then
                valueSize = New SizeF(32, 32)
            Else
                valueSize = g.MeasureString(Math.Round(value, 2).ToString, uiElements.standardFont)
            End If

            'Take the size of the measured name or value based on which is larger
            If nameSize.Width > valueSize.Width Then
                TextMeasurement = nameSize
                ' Records the character count of whichever label was wider, so Draw can tell when
                ' the value string grows past it.
                textCharacterWidth = Name.Length
            Else
                TextMeasurement = valueSize
                textCharacterWidth = Math.Round(value, 2).ToString.Length
            End If
            tmpBmp.Dispose()
            g.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Sets the value for the pin. The dontProcess parameter determines whether the method should call the parent's process method,
    ''' or just save the value in the pin. A trigger pin should never have its process function called when setting the value. An input
    ''' pin that is handled by an effect node shouldn't trigger its parent's process function when the value is set.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="format">Consider this the type of data that the pin is supposed to represent.</param>
    ''' <param name="dontProcess"></param>
    Public Sub setValue(ByVal value As Double, Optional ByVal format As ValueType = ValueType.valDouble, Optional ByVal dontProcess As Boolean = False)
        ' While debugging, every setValue uses up one step. Without a step available the value is
        ' neither stored nor passed on.
        debuggingPin = False
        If Not IsNothing(Parent.debugEngine) AndAlso Parent.debugEngine.isDebugging Then
            If Parent.debugEngine.TryAdvanceStep() Then
                debuggingPin = True
            Else
                Exit Sub
            End If
        End If

        If Direction = PinDirection.input Then
            'The input pin should determine the data type based on its output. The format types are valid to just pipe through the value into
            'the pin without conversion. For other format types, the data needs to be formatted.
            'Since 8 bit values are the lowest level format supported by the scripting engine, values of different sizes will be converted towards
            'the 8 bit size by masking out the least significant bytes of the value, so a 16 with a value of 256 is equivalent to an 8 bit value of 1.
            'This presents a problem for values less than 256 in the bottom 8 bits of a 16 bit value. Such large values would eventually round down to 0.
            'To avoid this complication, special processing is accomplished here to convert between value types.
            If format = pinFormat Or pinFormat = ValueType.valDynamic Then
                Me.value = value
                ' A dynamic pin takes the format of the first value it receives and keeps it from
                ' then on.
                If pinFormat = ValueType.valDynamic Then pinFormat = format
            ElseIf format = ValueType.valInt8 And pinFormat = ValueType.valInt16 Then
                ' 8-bit to 16-bit scales by 256, so 1 becomes 256 and 255 becomes 65280.
                Me.value = value * 256
            ElseIf format = ValueType.valInt8 And pinFormat = ValueType.valDouble Then
                Me.value = value * 256
            ElseIf format = ValueType.valInt8 And pinFormat = ValueType.valColor Then
                ' An 8-bit level becomes a grey of that level in all three channels.
                Me.value = System.Drawing.Color.FromArgb(value, value, value).ToArgb()
            ElseIf format = ValueType.valInt16 And pinFormat = ValueType.valInt8 Then
                'When converting from 16 to 8 bit, round down the lost value to prevent overflows. The minimum positive number should be 1 when the
                'original value is 256 or greater.
                Me.value = Math.Floor(value / 256)
            ElseIf format = ValueType.valInt16 And pinFormat = ValueType.valDouble Then
                Me.value = value
            ElseIf format = ValueType.valInt16 And pinFormat = ValueType.valColor Then
                Dim newVal As Integer = Math.Floor(value / 256)
                Me.value = System.Drawing.Color.FromArgb(newVal, newVal, newVal).ToArgb()
            ElseIf format = ValueType.valDouble And pinFormat = ValueType.valInt8 Then
                ' Same as the 16-bit case: 300.7 becomes 1.
                Me.value = Math.Floor(value / 256)
            ElseIf format = ValueType.valDouble And pinFormat = ValueType.valInt16 Then
                ' Double to 16-bit only drops the fraction, for example 300.7 becomes 300.
                Me.value = Math.Floor(value)
            ElseIf format = ValueType.valDouble And pinFormat = ValueType.valColor Then
                Dim newVal As Integer = Math.Floor(value / 256)
                ' Negative inputs are clamped because Color.FromArgb rejects channels below 0.
                If newVal < 0 Then newVal = 0
                If newVal > 255 Then newVal = 255
                Me.value = System.Drawing.Color.FromArgb(newVal, newVal, newVal).ToArgb()
            ElseIf format = ValueType.valColor And pinFormat = ValueType.valInt8 Then
                Dim newVal As System.Drawing.Color = System.Drawing.Color.FromArgb(value)
                ' A colour becomes the mean of its channels. (255,0,0) gives 85, and CInt rounds
                ' halves to even.
                Me.value = CInt((CInt(newVal.R) + newVal.G + newVal.B) / 3)
            ElseIf format = ValueType.valColor And pinFormat = ValueType.valInt16 Then
                Dim newVal As System.Drawing.Color = System.Drawing.Color.FromArgb(value)
                ' The rounded mean is scaled by 256, so (255,0,0) gives 21760.
                Me.value = CInt((CInt(newVal.R) + newVal.G + newVal.B) / 3) * 256
            ElseIf format = ValueType.valColor And pinFormat = ValueType.valDouble Then
                Dim newVal As System.Drawing.Color = System.Drawing.Color.FromArgb(value)
                ' Unlike the integer cases, the mean is not rounded first. (255,1,0) gives 85.33 ×
                ' 256 ≈ 21845.33.
                Me.value = ((CInt(newVal.R) + newVal.G + newVal.B) / 3) * 256
            End If
        Else
            ' Output pins keep the raw value and take the sender's format. Conversion happens only
            ' on the receiving input.
            Me.value = value
            pinFormat = format
        End If

        'Set the IsSet flag to true. This is used to check to make sure inputs are all set before a node is executed. Otherwise, nodes may receive
        'false default values that can negatively affect their operation.
        IsSet = True

        'Pipe the values along if appropriate
        If Not dontProcess Then
            'Set the value of all of the current output's current connectedPins
            For Each p As NodePin In ConnectedPins
                ' Outputs pass the unconverted value and format, and each input converts to its
                ' own type. An input has at most one connected pin, so its parent processes at
                ' most once per set.
                If Direction = PinDirection.output Then
                    'When changing outputs, push the changes along to all connected pins
                    p.setValue(value, format)
                Else
                    'When changing inputs, only push the value along if this node should be updated (i.e. the new inputs are different than the old ones, or the node is manually set to always update.
                    If (Parent.shouldUpdate) Then
                        Parent.process()
                        Parent.reset()
                    End If

                End If
            Next

            ' Processed fires only when the value was passed on.
            RaiseEvent Processed(Me, value)
        End If

    End Sub
    ''' <summary>
    ''' Gets the current value sent from the pin.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getValue() As Double
        Return value
    End Function
    ''' <summary>
    ''' Establishes a connection from this pin to another pin. Input pins can only be connected to one output, so if this pin is an input,
    ''' any other pin connected to this input is disconnected. An output pin can have multiple connections to inputs.
    ''' </summary>
    ''' <param name="pin">The pin to which this pin should be connected.</param>
    Public Sub connect(ByVal pin As NodePin)
        If IsNothing(pin) Then Return
        ' Connections must join an input and an output on two different nodes. Anything else is
        ' ignored.
        If pin IsNot Me And pin.Direction <> Direction And pin.Parent IsNot Parent Then
            If Direction = NodePin.PinDirection.input AndAlso Not ConnectedPins.Contains(pin) Then
                'Disconnect all exisitng pins from this input
                For n As Integer = ConnectedPins.Count - 1 To 0 Step -1
                    ' Disconnect resets this input to 0 before the new source is attached.
                    ConnectedPins(n).Disconnect(Me, False)
                Next
                ConnectedPins.Clear()
            End If
            'Now, if not already connected, connect this pins and the other one in both directions. (the other pin gets connected back to this one. This one gets the other added to its list as well.
            If Not ConnectedPins.Contains(pin) Then
                ConnectedPins.Add(pin)
                pin.connect(Me)
                RaiseEvent Connected(Me)
                'If this should be an output connecting to an input, make sure the input is updated with the value from the output immediately.
                If Direction = PinDirection.output Then
                    ' A new input receives the output's current value at once, then the output's
                    ' own node is processed.
                    pin.setValue(value, pinFormat)
                    Parent.process()
                End If
            End If

            IsConnected = True
        End If
    End Sub
    ''' <summary>
    ''' Disconnects a pin from another pin.
    ''' </summary>
    ''' <param name="pin">The pin to disconnect</param>
    Public Sub Disconnect(ByVal pin As NodePin, Optional ByVal skipEvent As Boolean = False)
        If pin.Direction = PinDirection.input Then
            ' Whichever side is the input is reset to 0 in its own format, and the reset is passed
            ' on so downstream nodes see the loss.
            pin.setValue(0, pin.pinFormat, False)
        End If
        If Direction = PinDirection.input Then
            setValue(0, pinFormat, False)
        End If

        'Make sure the pin to be disconnected is removed from this pins' connected pins
        ConnectedPins.Remove(pin)
        If ConnectedPins.Count = 0 Then
            IsConnected = False
        End If

        'If the pin that was disconnected is still connected (i.e. the other one disconnected)
        'tell it to break the connection with us.
        If pin.IsConnected Then
            ' IsConnected is cleared only when the list empties. This makes the two-sided
            ' disconnect stop once both sides have dropped each other.
            pin.Disconnect(Me)
        End If

        If Not skipEvent Then RaiseEvent Disconnected(Me)
    End Sub

    Public Sub DisconnectAll(Optional ByVal skipEvent As Boolean = False)
        ' Runs backwards because Disconnect removes entries from ConnectedPins.
        For n As Integer = ConnectedPins.Count - 1 To 0 Step -1
            Disconnect(ConnectedPins(n), skipEvent)
        Next
    End Sub

    Private debuggingPin As Boolean = False
    ''' <summary>
    ''' Debug events happen when setting the value for a pin. While drawing the pin, we set the debuggingPin flag, which serves two purposes:
    ''' it indicates that the last value set with setValue was a debug event, and will also display that fact in the visual editor. This
    ''' flag is reset prior to the next value getting set. Therefore, this routine can be manually called to make sure that no debugging events
    ''' are processed until the next time the pin changes.
    ''' </summary>
    Public Sub resetDebug()
        debuggingPin = False
    End Sub

    Public Sub Draw(ByVal gr As Graphics, ByVal offset As PointF, ByVal zoom As Single)
        'Draw the pin, set the value to indicate that we want to calcuate the label size for values
        drawing = True

        'If the value string has changed size, recalc label width
        If textCharacterWidth = 0 OrElse (DrawValue AndAlso Math.Round(value, 2).ToString.Length > textCharacterWidth) Then calculateLabelWidth()

        'Draw the connector
        Dim nodeBrush As SolidBrush
        Select Case pinFormat
            Case ValueType.valColor
                nodeBrush = New SolidBrush(Color.Green)
            Case ValueType.valDouble
                nodeBrush = New SolidBrush(Color.LightCyan)
            Case ValueType.valInt16
                nodeBrush = New SolidBrush(Color.LightBlue)
            Case ValueType.valDynamic
                nodeBrush = New SolidBrush(Color.Orange)
            Case Else
                nodeBrush = New SolidBrush(Color.Gray)
        End Select

        ' Marks a pin whose last value arrived as a debug step. The mark stays until the next
        ' setValue or resetDebug.
        If debuggingPin Then
            nodeBrush.Dispose()
            nodeBrush = New SolidBrush(Color.LimeGreen)
        End If
        gr.DrawEllipse(Pens.Black, Bounds)
        gr.FillEllipse(nodeBrush, Bounds)
        nodeBrush.Dispose()

        'Draw the label or the value
        Dim sf As StringFormat = New StringFormat()
        sf.LineAlignment = StringAlignment.Center
        If Direction = PinDirection.input Then
            sf.Alignment = StringAlignment.Near
        Else
            sf.Alignment = StringAlignment.Far
        End If

        If DrawValue Then
            If pinFormat = ValueType.valColor Then
                If Direction = PinDirection.input Then
                    ' A colour is shown as a swatch the height of the label, at the near edge for
                    ' inputs and the far edge for outputs.
                    Using swatchBrush As New SolidBrush(Color.FromArgb(value))
                        gr.FillEllipse(swatchBrush, LabelBounds.X, LabelBounds.Y, LabelBounds.Height, LabelBounds.Height)
                    End Using
                Else
                    Using swatchBrush As New SolidBrush(Color.FromArgb(value))
                        gr.FillEllipse(swatchBrush, LabelBounds.Right - LabelBounds.Height, LabelBounds.Y, LabelBounds.Height, LabelBounds.Height)
                    End Using
                End If
            Else
                Using labelFont As New Font("Arial", 8.0F * zoom)
                    gr.DrawString(Math.Round(value, 2).ToString, labelFont, Brushes.Black, LabelBounds, sf)
                End Using
            End If
        Else
            Using labelFont As New Font("Arial", 8.0F * zoom)
                gr.DrawString(Name, labelFont, Brushes.Black, LabelBounds, sf)
            End Using
        End If
        sf.Dispose()
    End Sub

    Public Sub drawConnections(ByVal gr As Graphics, ByVal offset As PointF, ByVal zoom As Double)
        'Draw connections to input pins with 1 or more connection to send data From/to
        If Direction = PinDirection.input And ConnectedPins.Count > 0 Then
            Dim pPts(3) As PointF
            Dim startP As PointF = getCenter()
            Dim stopP As PointF = ConnectedPins(0).getCenter()
            ' Control points sit 70% of the horizontal gap away from each end. Pins 200 apart give
            ' an offset of 140.
            Dim stopOffset As Single = Math.Abs(startP.X - stopP.X) * 0.7

            pPts(0) = getCenter()
            pPts(1) = New PointF(pPts(0).X - stopOffset, pPts(0).Y)
            pPts(3) = ConnectedPins(0).getCenter()
            pPts(2) = New PointF(pPts(3).X + stopOffset, pPts(3).Y)
            Try
                ' A wire is highlighted when this node is upstream-selected and its source is
                ' either selected or upstream-selected.
                If Parent.isUpstreamSelected And (ConnectedPins(0).Parent.isSelected Or ConnectedPins(0).Parent.isUpstreamSelected) Then
                    gr.DrawBezier(Pens.Orange, pPts(0), pPts(1), pPts(2), pPts(3))
                Else
                    gr.DrawBezier(Pens.Black, pPts(0), pPts(1), pPts(2), pPts(3))
                End If
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' returns the X/Y coordinates of the pin's center instead of the upper left hand corner
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getCenter() As PointF
        Return New PointF(Bounds.Width / 2 + Bounds.X, Bounds.Height / 2 + Bounds.Y)
    End Function

    Private textCharacterWidth As Integer

    ''' <summary>
    ''' given a point, determines whether any part of this pin lays within that point
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <returns></returns>
    ''' <remarks>tests if any part of the pin's bounds contains the point, so it should work fine with the control points</remarks>
    Public Function hitTest(ByVal pt As PointF) As Boolean
        If Bounds.Contains(pt) Then Return True

        Return False
    End Function

    Public Sub Save(ByVal str As System.Text.StringBuilder)

        str.AppendLine("<pin>")
        ' Only the name is free text and needs escaping. The other fields are numbers, GUIDs or
        ' True/False.
        str.AppendLine("<pinName>" + SecurityElement.Escape(Name) + "</pinName>")
        str.AppendLine("<pinID>" + Id.ToString + "</pinID>")
        str.AppendLine("<pinDirection>" & Direction & "</pinDirection>")
        str.AppendLine("<pinFormat>" & pinFormat & "</pinFormat>")
        str.AppendLine("<pinShowValue>" & DrawValue & "</pinShowValue>")
        ' Only inputs store their connection, as the connected output's Id. Load keeps it in
        ' PinConnectionID so the link can be restored once all pins exist.
        If ConnectedPins.Count > 0 And Direction = PinDirection.input Then
            str.AppendLine("<pinConnection>" + ConnectedPins(0).Id.ToString + "</pinConnection>")
        End If
        str.AppendLine("</pin>")

    End Sub

    Public Sub Load(ByVal inXML As String)
        'Reads the information from an XML formatted string and imports into the pin structure.
        Try
            Dim eventReader As New XmlTextReader(New IO.StringReader(inXML))
            ' With no resolver, external entities and DTDs in the data are not fetched.
            eventReader.XmlResolver = Nothing
            eventReader.WhitespaceHandling = WhitespaceHandling.None
            Dim elmtName As String = ""
            Dim elmtValue As String
            'Read each element in the XML until we've exhausted the stream
            While eventReader.Read
                'While we are on a text element, the name of the text element is given by the name of the
                'immediately preceding element. We must save this information to properly categorize what
                'information is being read.
                If eventReader.IsStartElement Then
                    ' A text node carries no element name, so the most recent start element tells
                    ' which field the text belongs to.
                    elmtName = eventReader.Name
                End If
                'Check to see what type of element we are currently reading
                If eventReader.NodeType = Xml.XmlNodeType.Text Then
                    'When we have a text element, get the value of that element.
                    elmtValue = eventReader.Value
                    If elmtName = "pinName" Then
                        Me.Name = elmtValue
                    ElseIf elmtName = "pinID" Then
                        ' Replaces the Id generated at construction, so saved connection Ids still
                        ' match after loading.
                        Me.Id = Guid.Parse(elmtValue)
                    ElseIf elmtName = "pinDirection" Then
                        Me.Direction = CInt(elmtValue)
                    ElseIf elmtName = "pinConnection" Then
                        Me.PinConnectionID = Guid.Parse(elmtValue)
                    ElseIf elmtName = "pinFormat" Then
                        Me.pinFormat = CInt(elmtValue)
                    ElseIf elmtName = "pinShowValue" Then
                        Me.DrawValue = CBool(elmtValue)
                    End If
                End If
            End While
        Catch ex As Exception
            ' On a parse error, fields read so far stay applied and the rest keep their previous
            ' values.
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
