''' <summary>
''' Collects the values an effect sends to fixture attributes through a growing list of input pins.
''' The last input is always a placeholder named "Add Attribute". Connecting a pin names it, and
''' connecting the placeholder appends a new one. Disconnecting trims trailing unconnected pins back
''' to one placeholder. getValues reads every input except the placeholder, and on its first call it
''' also tidies up the pins as they stood at load time.
''' </summary>
Public Class effectOutputNode
    Inherits node

    ''' <summary>
    ''' Cleared after the first getValues call, so the load-time pruning of pins runs only once.
    ''' </summary>
    Private initializing As Boolean = True

    Public Sub New()
        Me.inputFormat = nodePin.valueType.valDouble
        Me.Name = "Effect Output"
        Me.addInput("Add Attribute", True)
        Me.tooltip = "Input values that will be mapped to fixture attributes modified by this effect."
    End Sub

    Public Overrides Sub process()

    End Sub

    Public Overrides Sub connected(p As nodePin)
        MyBase.connected(p)
        ' Each connection names its pin from the user's input; connecting the last pin adds a new placeholder pin last.
        Dim attrName As String = common.RemoveIllegalXMLCharacters(InputBox("Output Attribute Name"))
        p.Name = attrName
        If p Is Me.inputs(Me.inputs.Count - 1) Then
            Me.addInput("Add Attribute", True)
            ' The new placeholder is set to Int16, the same format disconnected resets pins to.
            Me.inputs(Me.inputs.Count - 1).pinFormat = nodePin.valueType.valInt16
        End If
    End Sub

    Public Overrides Sub disconnected(p As nodePin)
        MyBase.disconnected(p)

        ' Resets the freed pin to Int16 so the placeholder it may become matches the ones
        ' connected creates.
        p.pinFormat = nodePin.valueType.valInt16

        If Me.inputs.Count > 1 Then
            ' Removes trailing pins until the second-to-last input is connected or a single input
            ' remains. Whatever pin is then last is renamed as the placeholder.
            Do Until Me.inputs(Me.inputs.Count - 2).connectedPins.Count > 0
                Me.inputs.RemoveAt(Me.inputs.Count - 1)
                If Me.inputs.Count = 1 Then Exit Do
            Loop
        End If

        Me.inputs(Me.inputs.Count - 1).Name = "Add Attribute"
    End Sub

    Structure NodeValueOutput
        Public value As Integer
        Public name As String
    End Structure

    Public Function getValues() As NodeValueOutput()

        ' Inputs that came back from a saved graph without a connection are dropped. If that
        ' leaves no pin named "Add Attribute", a placeholder is added at the end.
        If Me.initializing Then
            If Me.inputs.Count > 1 Then
                For i As Integer = Me.inputs.Count - 1 To 0 Step -1
                    If Me.inputs(i).connectedPins.Count = 0 Then
                        Me.inputs.RemoveAt(i)
                    End If
                Next
            End If

            Dim outPinFound As Boolean = False
            For i As Integer = 0 To Me.inputs.Count - 1
                If Me.inputs(i).Name = "Add Attribute" Then outPinFound = True
            Next
            If Not outPinFound Then
                Me.addInput("Add Attribute", True)
                Me.inputs(Me.inputs.Count - 1).pinFormat = nodePin.valueType.valInt16
            End If

            Me.initializing = False
        End If

        ' Sized to exclude the last input, the placeholder; with only the placeholder present this
        ' gives an empty array.
        Dim values(0 To Me.inputs.Count - 2) As NodeValueOutput

        For i As Integer = 0 To Me.inputs.Count - 2
            Dim currOutput As New NodeValueOutput
            currOutput.name = Me.inputs(i).Name
            ' CInt rounds to the nearest integer (halves to even), so 2.5 becomes 2 and 3.5
            ' becomes 4.
            currOutput.value = CInt(Me.inputs(i).getValue)
            values(i) = currOutput
        Next

        Return values
    End Function
End Class
