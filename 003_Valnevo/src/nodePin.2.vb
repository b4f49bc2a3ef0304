' Models one connection point on a node. It holds the pin's current value and format, keeps the
' two-way link with the pins it connects to, and handles drawing, hit testing and XML save/load.
' Values enter through setValue: an output pin stores the value and pushes it unchanged to each
' connected input. The input pin converts it into its own format and can make its parent node
' process again. connect and disconnect always update both ends of a link. An input keeps at most
' one source, which Save relies on when it writes a single connection id.
Imports System.Text

Public Class nodePin

    Public Enum pinDirection
        input
        output
    End Enum

    ''' <summary>
    ''' valDynamic takes on the format of the first value it receives. valInt16 is the default for
    ''' new pins.
    ''' </summary>
    Public Enum valueType
        valInt8
        valInt16
        valDouble
        valColor

        valDynamic
    End Enum

    Public Name As String
    Public id As Guid = Guid.NewGuid
    Public direction As pinDirection
    Public connectedPins As New List(Of nodePin)
    ''' <summary>
    ''' Filled by Load with the id of the pin an input was linked to; the live link is rebuilt later
    ''' from this id.
    ''' </summary>
    Public pinConnectionID As Guid
    Public isConnected As Boolean = False
    Public parent As node
    Private value As Double
    Public drawValue As Boolean = False
    Public pinFormat As valueType = valueType.valInt16
    Public bounds As RectangleF
    ' Where the pin's label text will be drawn. Stored here to speed up drawing & readjustment with scaling.
    Public labelBounds As RectangleF
    ''' <summary>
    ''' Set on every stored value, in either direction, and never cleared in this class.
    ''' </summary>
    Public isSet As Boolean = False

    Public Event connected(p As nodePin)
    Public Event disconnected(p As nodePin)

    ''' <summary>
    ''' True while this pin's last value arrived during a debug step; Draw then colours it lime
    ''' green.
    ''' </summary>
    Private debuggingPin As Boolean = False

    Public Sub New(ByVal name As String, ByVal parent As node, direction As pinDirection)
        Me.parent = parent

        Me.Name = name
        Me.direction = direction
    End Sub

    Public Sub setValue(value As Double, format As valueType, Optional dontProcess As Boolean = False)
        Me.debuggingPin = False
        If Not IsNothing(Me.parent.debugEngine) AndAlso Me.parent.debugEngine.isDebugging Then
            ' While debugging, a value is only taken when the debug engine allows another step.
            ' Otherwise the call returns before storing or propagating anything.
            If Not Me.parent.debugEngine.TryAdvanceStep Then Exit Sub
            Me.debuggingPin = True
        End If

        If Me.direction = pinDirection.input Then
            ' Input-side conversion between formats. Int8 is treated as 0 to 255 and Int16 as that
            ' times 256, while a double passes into Int16 with only Math.Floor. Colours reduce to
            ' the average of R, G and B, so R 30, G 60, B 90 gives 60 for Int8 and 15360 for
            ' Int16. A pair of formats not listed below leaves the stored value unchanged.
            If format = Me.pinFormat Or Me.pinFormat = valueType.valDynamic Then
                Me.value = value
                If Me.pinFormat = valueType.valDynamic Then Me.pinFormat = format
            ElseIf format = valueType.valInt8 And Me.pinFormat = valueType.valInt16 Then
                ' Example: Int8 200 becomes 51200 on an Int16 pin, and going back the other way,
                ' Math.Floor(51200 / 256) gives 200.
                Me.value = value * 256 ' Scale up
            ElseIf format = valueType.valInt8 And Me.pinFormat = valueType.valDouble Then
                Me.value = value * 256 ' Scale up
            ElseIf format = valueType.valInt8 And Me.pinFormat = valueType.valColor Then
                ' Builds a grey from the value; Color.FromArgb throws ArgumentException for a
                ' component outside 0 to 255.
                Me.value = Color.FromArgb(value, value, value).ToArgb
            ElseIf format = valueType.valInt16 And Me.pinFormat = valueType.valInt8 Then
                Me.value = Math.Floor(value / 256)
            ElseIf format = valueType.valInt16 And Me.pinFormat = valueType.valDouble Then
                Me.value = value
            ElseIf format = valueType.valInt16 And Me.pinFormat = valueType.valColor Then
                Dim intVal As Integer = CType(Math.Floor(value / 256), Integer)
                Me.value = Color.FromArgb(intVal, intVal, intVal).ToArgb
            ElseIf format = valueType.valDouble And Me.pinFormat = valueType.valInt8 Then
                Me.value = Math.Floor(value / 256)
            ElseIf format = valueType.valDouble And Me.pinFormat = valueType.valInt16 Then
                Me.value = Math.Floor(value)
            ElseIf format = valueType.valDouble And Me.pinFormat = valueType.valColor Then
                ' The double is scaled down by 256 first, so 25600 becomes grey level 100.
                Dim intVal As Integer = CType(Math.Floor(value / 256), Integer)
                Me.value = Color.FromArgb(intVal, intVal, intVal).ToArgb
            ElseIf format = valueType.valColor And Me.pinFormat = valueType.valInt8 Then
                Dim col As Color
                col = Color.FromArgb(CType(value, Integer))
                Me.value = CInt((CInt(col.R) + col.G + col.B) / 3)
            ElseIf format = valueType.valColor And Me.pinFormat = valueType.valInt16 Then
                Dim col As Color
                col = Color.FromArgb(CType(value, Integer))
                Me.value = CInt((CInt(col.R) + col.G + col.B) / 3) * 256
            ElseIf format = valueType.valColor And Me.pinFormat = valueType.valDouble Then
                Dim col As Color
                col = Color.FromArgb(CType(value, Integer))
                Me.value = (CInt(col.R) + col.G + col.B) / 3 * 256
            End If
        Else ' Output pin, just copy it across.
            ' Output pins keep the sender's format as well, so the receiving input does the
            ' conversion, not the output.
            Me.value = value
            Me.pinFormat = format
        End If
        Me.isSet = True
        ' dontProcess stores the value without pushing it on, which stops the chain of updates.
        If Not dontProcess Then
            For Each pin As nodePin In Me.connectedPins
                If Me.direction = pinDirection.output Then
                    ' The original value and format are forwarded, not this pin's converted copy.
                    pin.setValue(value, format)
                ElseIf Me.parent.shouldUpdate Then
                    ' An input triggers its parent's process and reset only when the parent says
                    ' it should update, and once per linked pin.
                    Me.parent.process()
                    Me.parent.reset()
                End If
            Next
        End If
    End Sub

    Public Function getValue() As Double
        Return Me.value
    End Function

    Public Sub connect(ByVal pin As nodePin)
        If Not IsNothing(pin) Then
            ' Rejects linking a pin to itself, two pins of the same direction, or two pins on the
            ' same node.
            If Not pin Is Me And pin.direction <> Me.direction And pin.parent IsNot Me.parent Then

                ' If we're an input, ensure that there's only one connection
                If Me.direction = pinDirection.input And Not Me.connectedPins.Contains(pin) Then
                    ' Before an input accepts a new source, it drops its old links. It walks
                    ' backwards because each disconnect removes an entry from connectedPins.
                    For i As Integer = Me.connectedPins.Count - 1 To 0 Step -1
                        Me.connectedPins(i).disconnect(Me)
                    Next
                    Me.connectedPins.Clear()
                End If

                If Not Me.connectedPins.Contains(pin) Then
                    Me.connectedPins.Add(pin)
                    ' The reverse call registers this pin on the other side. The Contains check
                    ' there ends the mutual recursion after one round.
                    pin.connect(Me)
                    RaiseEvent connected(Me)

                    If Me.direction = pinDirection.output Then
                        ' A newly linked input gets the output's current value at once, and the
                        ' output's parent reprocesses.
                        pin.setValue(Me.value, Me.pinFormat)
                        Me.parent.process()
                    End If
                End If
                Me.isConnected = True
            End If
        End If
    End Sub

    Public Sub disconnect(ByVal pin As nodePin, Optional skipEvent As Boolean = False)

        ' If one side is set to 0 then the other should be too in case the node doesn't reset - avoids residual values
        If pin.direction = pinDirection.input Then pin.setValue(0, pin.pinFormat)
        ' Both ends are zeroed when they are inputs, so a downstream node that does not reset
        ' itself is not left with a stale value.
        If Me.direction = pinDirection.input Then Me.setValue(0, Me.pinFormat)
        Me.connectedPins.Remove(pin)
        If Me.connectedPins.Count = 0 Then Me.isConnected = False

        ' The other side is only asked to drop this pin while it still reports a connection, which
        ' ends the mutual calls once it has none.
        If pin.isConnected Then pin.disconnect(Me)

        If Not skipEvent Then RaiseEvent disconnected(Me)
    End Sub

    Public Sub resetDebug()
        Me.debuggingPin = False
    End Sub

    Public Sub Draw(gr As Graphics, offset As PointF, zoom As Single)
        Dim b As SolidBrush
        ' Fill colour encodes the pin format; Int8 has no case of its own and falls to grey.
        Select Case Me.pinFormat
            Case valueType.valColor
                b = New SolidBrush(Color.Green)
            Case valueType.valDouble
                b = New SolidBrush(Color.LightCyan)
            Case valueType.valInt16
                b = New SolidBrush(Color.LightBlue)
            Case valueType.valDynamic
                b = New SolidBrush(Color.Orange)
            Case Else
                b = New SolidBrush(Color.Gray)
        End Select

        If Me.debuggingPin Then
            b.Dispose()
            b = New SolidBrush(Color.LimeGreen)
        End If

        gr.DrawEllipse(Pens.Black, Me.bounds)
        gr.FillEllipse(b, Me.bounds)
        b.Dispose()

        Dim sf As New StringFormat()
        sf.LineAlignment = StringAlignment.Center

        If Me.direction = pinDirection.input Then
            sf.Alignment = StringAlignment.Near
        Else
            sf.Alignment = StringAlignment.Far
        End If

        Using nameFont As New Font("Arial", 8 * zoom)
            gr.DrawString(Me.Name, nameFont, Brushes.Black, Me.labelBounds, sf)
        End Using

        ' The value box is three quarters of the label width. It sits left of the label for
        ' outputs and right of it for inputs, so it lands outside the node body.
        Dim valBounds As RectangleF = Me.labelBounds
        valBounds.Width = valBounds.Width * 0.75

        If Me.drawValue Then
            If Me.direction = pinDirection.output Then
                valBounds.X = valBounds.X - valBounds.Width
                sf.Alignment = StringAlignment.Center
                ' Colour pins show a swatch of the stored ARGB value instead of a number.
                If Me.pinFormat = valueType.valColor Then
                    Using swatch As New SolidBrush(Color.FromArgb(Me.value))
                        gr.FillRectangle(swatch, valBounds)
                    End Using
                Else
                    Using valFont As New Font("Arial", 7 * zoom)
                        gr.DrawString(Math.Round(Me.value, 2).ToString(), valFont, Brushes.Black, valBounds, sf)
                    End Using
                End If
            Else
                valBounds.X = valBounds.X + valBounds.Width
                sf.Alignment = StringAlignment.Center
                If Me.pinFormat = valueType.valColor Then
                    Using swatch As New SolidBrush(Color.FromArgb(Me.value))
                        gr.FillRectangle(swatch, valBounds)
                    End Using
                Else
                    Using valFont As New Font("Arial", 7 * zoom)
                        gr.DrawString(Math.Round(Me.value, 2).ToString(), valFont, Brushes.Black, valBounds, sf)
                    End Using
                End If
            End If
        End If
        sf.Dispose()
    End Sub

    Public Function getCenter() As PointF
        ' Centre of the pin circle, where connection lines attach.
        Dim pt As New PointF(Me.bounds.Width / 2 + Me.bounds.X, Me.bounds.Height / 2 + Me.bounds.Y)
        Return pt
    End Function

    Public Function hitTest(pt As PointF) As Boolean
        If Me.bounds.Contains(pt) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Save(str As StringBuilder)
        str.AppendLine("<pin>")

        ' SecurityElement.Escape escapes XML markup characters in the name so user text cannot
        ' break the file's structure.
        str.AppendLine("<pinName>" & System.Security.SecurityElement.Escape(Me.Name) & "</pinName>")
        str.AppendLine("<pinID>" & Me.id.ToString() & "</pinID>")
        str.AppendLine("<pinDirection>" & CType(Me.direction, Integer) & "</pinDirection>")
        str.AppendLine("<pinFormat>" & CType(Me.pinFormat, Integer) & "</pinFormat>")
        ' Only inputs write a connection, and only their first (single) source; outputs are stored
        ' without links.
        If Me.connectedPins.Count > 0 And Me.direction = pinDirection.input Then str.AppendLine("<pinConnection>" & Me.connectedPins(0).id.ToString() & "</pinConnection>")

        str.AppendLine("</pin>")
    End Sub

    Public Sub Load(inXML As String)
        Try
            Dim variables As New List(Of container.nameValuePair)
            Dim variable As New container.nameValuePair
            Dim readString As New System.Xml.XmlTextReader(New System.IO.StringReader(inXML))
            readString.WhitespaceHandling = Xml.WhitespaceHandling.None
            Dim currProperty As String = ""
            ' currProperty remembers the most recent start element, so each text node is applied
            ' to the field named by its enclosing tag.
            While readString.Read()
                If readString.IsStartElement Then
                    currProperty = readString.Name
                End If

                If Not readString.NodeType = Xml.XmlNodeType.Text Then
                    If Not readString.IsStartElement Then
                        If readString.Name = "nodeVariable" Then

                        End If
                    End If
                Else
                    If currProperty = "pinName" Then
                        Me.Name = readString.Value
                    ElseIf currProperty = "pinID" Then
                        Me.id = Guid.Parse(readString.Value)
                    ElseIf currProperty = "pinDirection" Then
                        Me.direction = CType(CType(readString.Value, Integer), nodePin.pinDirection)
                    ElseIf currProperty = "pinConnection" Then
                        Me.pinConnectionID = Guid.Parse(readString.Value)
                    ElseIf currProperty = "pinFormat" Then
                        Me.pinFormat = CType(CType(readString.Value, Integer), nodePin.valueType)
                    End If
                End If
            End While

        Catch ex As Exception
            ' Any parse error is logged, and fields already read before the failure keep their new
            ' values.
            log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
