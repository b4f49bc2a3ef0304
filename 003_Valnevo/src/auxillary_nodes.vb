' Defines graph nodes that derive from node, declare their pins and value formats in the
' constructor, and compute outputs in process by reading inputs(i).getValue and writing
' outputs(i).setValue with a format. The nodes fall into color, math, list and branch control, a
' square shape generator and a shared-variable reader. Some nodes grow or shrink their input list
' in connected and disconnected so that a trailing unlinked pin stays free for the next link.
' Editable nodes open a dialog from modify when the click falls inside bounds, and save their
' settings as name/value pairs through getState and setState.
Imports System.Drawing
Imports Valnevo.nodePin

#Region "Color Nodes"

''' <summary>
''' Splits a 16-bit value into high and low bytes: for input 1000, Coarse is Floor(1000/256) = 3 and
''' Fine is 1000 Mod 256 = 232, and 3*256 + 232 gives 1000 back.
''' </summary>
Public Class coarseFineNode
    Inherits node

    Public Sub New()
        MyBase.New()

        Name = "Coarse Fine"

        inputFormat = valueType.valInt16
        outputFormat = valueType.valInt8

        addInput("Value")

        addOutput("Coarse")
        addOutput("Fine")


        Me.tooltip() = "Separates a 16 bit value into its coarse and fine components."

    End Sub

    Public Overrides Sub process()

        Dim len As Integer = outputs.Count

        outputs(0).setValue(CInt(Math.Floor(inputs(0).getValue / 256)), valueType.valInt8)

        outputs(1).setValue(CInt(inputs(0).getValue Mod 256), valueType.valInt8)
    End Sub

End Class

Public Class colorNode
    Inherits node

    ''' <summary>
    ''' Holds the chosen color as an ARGB integer stored in a Double; it starts at 0 and is both the
    ''' value sent to the output and the value saved by getState.
    ''' </summary>
    Private Value As Double

    Public Sub New()
        MyBase.New()

        outputFormat = valueType.valColor

        Name = "Color"
        addOutput("color", True)

        Me.tooltip = "Outputs the selected color."

    End Sub

    Public Overrides Sub process()

        outputs(0).setValue(Value, valueType.valColor, False)

    End Sub

    ''' <summary>
    ''' Only a click inside bounds opens the color dialog, seeded with the current color; on OK the
    ''' new ARGB value is stored and process runs at once, so downstream pins see it without waiting
    ''' for the next pass.
    ''' </summary>
    Public Overrides Sub modify(ByVal loc As PointF)

        If bounds.Contains(loc) Then

            Dim tempDialog As New colorDialog(Color.FromArgb(CInt(Value)))

            If tempDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Value = tempDialog.value.ToArgb
                process()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Restores the color from the "value" pair written by getState; the string is converted
    ''' implicitly to Double, and pairs with other names are ignored.
    ''' </summary>
    Public Overrides Sub setState(ByVal state As List(Of container.nameValuePair))
        For Each pair In state
            If pair.name = "value" Then Value = pair.value
        Next
    End Sub

    Public Overrides Function getState() As List(Of container.nameValuePair)
        Dim lst As New List(Of container.nameValuePair)
        Dim pair As New container.nameValuePair
        pair.name = "value"
        pair.value = Value.ToString
        lst.Add(pair)

        Return lst

    End Function

End Class

Public Class combineColorsNode
    Inherits node

    Public Sub New()
        MyBase.New()

        Name = "Combine Colors"

        inputFormat = valueType.valInt8
        outputFormat = valueType.valColor

        addOutput("Color", True)

        addInput("R", True)
        addInput("G", True)
        addInput("B", True)

        Me.tooltip = "Combine red green and blue values into a single color."

    End Sub

    Public Overrides Sub process()

        ' Inputs are read as R, G, B in pin order and rounded by CInt; alpha is fixed at 255, and
        ' Color.FromArgb raises an exception if any channel falls outside 0 to 255.
        Dim tempColor As Color = Color.FromArgb(CInt(inputs(0).getValue), CInt(inputs(1).getValue), CInt(inputs(2).getValue))

        outputs(0).setValue(tempColor.ToArgb, valueType.valColor, False)

    End Sub

End Class

#End Region

#Region "Math"

Public Class addNode
    Inherits node

    Public Sub New()
        MyBase.New()

        Name = "Add"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Value A")
        addInput("Value B")

        addOutput("Result")


        Me.tooltip = "Add the values of the inputs together."

    End Sub

    Public Overrides Sub process()

        outputs(0).setValue(inputs(0).getValue + inputs(1).getValue, valueType.valDouble)

    End Sub


End Class

Public Class divideNode
    Inherits node

    Public Sub New()
        MyBase.New()


        Name = "Divide"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Value A")
        addInput("Value B")

        addOutput("Result")

        Me.tooltip = "Divide Value A by Value B and output the result."

    End Sub

    Public Overrides Sub process()

        ' A zero on either side outputs 0 instead of dividing, so a zero divisor never yields
        ' Infinity or NaN: 0/5 and 5/0 both output 0, while 6/4 outputs 1.5.
        If inputs(0).getValue = 0 Or inputs(1).getValue = 0 Then
            outputs(0).setValue(0, valueType.valDouble)
        Else
            outputs(0).setValue(inputs(0).getValue / inputs(1).getValue, valueType.valDouble)
        End If

    End Sub

End Class

Public Class multiplyNode
    Inherits node

    Public Sub New()
        MyBase.New()

        Name = "Multiply"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Value A")
        addInput("Value B")

        addOutput("Result")

        Me.tooltip = "Multiply Value A by Value B and output the result."

    End Sub

    Public Overrides Sub process()

        outputs(0).setValue(inputs(0).getValue * inputs(1).getValue, valueType.valDouble)

    End Sub


End Class

Public Class remainderNode
    Inherits node

    Public Sub New()
        MyBase.New()

        Name = "Remainder"


        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble


        addInput("Value A")
        addInput("Value B")
        addOutput("Result")


        Me.tooltip = "Divide the Value A by the Value B and output the remainder."



    End Sub

    Public Overrides Sub process()

        ' As in divideNode, a zero on either side outputs 0; otherwise VB Mod keeps the sign of
        ' Value A, so 7 Mod 3 is 1 and -7 Mod 3 is -1.
        If inputs(0).getValue = 0 Or inputs(1).getValue = 0 Then
            outputs(0).setValue(0, valueType.valDouble)
        Else
            outputs(0).setValue(inputs(0).getValue Mod inputs(1).getValue, valueType.valDouble)
        End If

    End Sub

End Class

Public Class powerNode
    Inherits node

    Public Sub New()
        MyBase.New()


        Name = "Power"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Base")
        addInput("Power")
        addOutput("Result")

        Me.tooltip = "Returns a specified number raised to the specified power."

    End Sub

    Public Overrides Sub process()

        ' VB ^ works on Double, so 2 ^ 0.5 gives about 1.414, and a negative base with a
        ' fractional power gives NaN.
        outputs(0).setValue(inputs(0).getValue ^ inputs(1).getValue, valueType.valDouble)

    End Sub

End Class

Public Class floorNode
    Inherits node

    Public Sub New()
        MyBase.New()

        Name = "Floor"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Value")
        addOutput("Result")

        Me.tooltip = "Returns the floor of the given value."


    End Sub

    Public Overrides Sub process()

        ' The floored value is sent as valInt16 rather than in the node's valDouble output format;
        ' 2.7 becomes 2 and -2.3 becomes -3.
        outputs(0).setValue(Math.Floor(inputs(0).getValue), valueType.valInt16)

    End Sub

End Class

Public Class ceilingNode
    Inherits node

    Public Sub New()
        MyBase.New()

        Name = "Ceiling"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Value")
        addOutput("Result")

        Me.tooltip = "Returns the ceiling of the given value."


    End Sub

    Public Overrides Sub process()

        ' Rounds up instead of down: 2.1 becomes 3 and -2.7 becomes -2, also sent as valInt16.
        outputs(0).setValue(Math.Ceiling(inputs(0).getValue), valueType.valInt16)

    End Sub

End Class

Public Class absoluteValueNode
    Inherits node

    Public Sub New()
        MyBase.New()


        Name = "Absolute Value"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Value")
        addOutput("Result")

        Me.tooltip = "Returns the absolute value of the given value."



    End Sub

    Public Overrides Sub process()

        outputs(0).setValue(Math.Abs(inputs(0).getValue), valueType.valDouble)


    End Sub

End Class

Public Class invertNode
    Inherits node

    Public Sub New()
        MyBase.New()

        Name = "Invert"


        addInput("Value")
        addOutput("Result")

        Me.tooltip = "Return the 16 bit inverse of the given number."


    End Sub

    Public Overrides Sub process()

        ' Mirrors the value within the 16-bit range: 0 becomes 65535 and 1000 becomes 64535.
        outputs(0).setValue(UInt16.MaxValue - inputs(0).getValue, valueType.valInt16)

    End Sub

End Class

#End Region

#Region "Program Control"
''' <summary>
''' Pin 0 is the index and pins 1 onward are list items, and the last item pin is kept unlinked so
''' that a new item can be added.
''' </summary>
Public Class listSelectionNode
    Inherits node


    Public Sub New()
        MyBase.New()

        inputFormat = valueType.valDynamic
        outputFormat = valueType.valDynamic

        Name = "List Selection"

        addInput("Index")
        addInput("1")
        ' The Index pin is fixed to valInt16, while item pins keep the node's valDynamic input
        ' format.
        inputs(0).pinFormat = valueType.valInt16
        addOutput("Value")

        Me.tooltip = "Select the item in the list at the given index."

    End Sub

    Public Overrides Sub process()

        If inputs.Count > 1 Then
            Dim index As Integer = inputs(0).getValue

            ' The index addresses inputs directly and must be below Count-1, which keeps the
            ' trailing empty pin out of reach. With pins Index, 1, 2 and an empty 3, index 2
            ' outputs pin 2's value in that pin's format, and index 3 leaves the output unchanged.
            If index >= 0 AndAlso index < inputs.Count - 1 Then outputs(0).setValue(inputs(index).getValue, inputs(index).pinFormat)
        End If
    End Sub

    Public Overrides Sub connected(p As nodePin)

        MyBase.connected(p)
        ' Once the last pin gains a link, a new pin is appended and named by the count before the
        ' add; with Index and 1 present, linking 1 adds pin 2.
        If inputs(inputs.Count - 1).connectedPins.Count > 0 Then addInput((inputs.Count).ToString)

    End Sub

    Public Overrides Sub disconnected(p As nodePin)
        MyBase.disconnected(p)

        ' The released pin goes back to valDynamic so that its next link can carry any format.
        p.pinFormat = valueType.valDynamic

        ' Drops trailing pins while the pin before last is unlinked and renumbers the rest after
        ' each removal; the Count = 2 check keeps Index and one item pin.
        If inputs.Count > 2 Then
            Do While inputs(inputs.Count - 2).connectedPins.Count <= 0 'stop at the last connected index before the "add input" input
                inputs.RemoveAt(inputs.Count - 1)

                Dim i As Integer = 0
                Dim p2 As nodePin
                For Each p2 In inputs
                    If i > 0 Then
                        p2.Name = i.ToString
                    Else
                        p2.Name = "Index"
                    End If
                    i += 1
                Next

                'cleanup last index
                If inputs.Count = 2 Then Exit Do
            Loop
        End If

    End Sub

End Class

Public Class ifEqualNode
    Inherits node


    Public Sub New()
        MyBase.New()

        Name = "If Equal"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Value A")
        addInput("Value B")
        addInput("Then")
        addInput("Else")
        addOutput("Result")


        Me.tooltip = "If Value A equals Value B, Output whatever is connected to ""Then"".
If it's not then output whatever is connected to ""Else""."

    End Sub

    Public Overrides Sub process()

        ' The chosen branch's value is forwarded in the format of the pin that feeds it; an
        ' unlinked Then or Else pin forwards its own value as valInt16.
        If inputs(0).getValue = inputs(1).getValue Then
            If inputs(2).isConnected Then
                outputs(0).setValue(inputs(2).getValue, inputs(2).connectedPins(0).pinFormat)
            Else
                outputs(0).setValue(inputs(2).getValue, valueType.valInt16)
            End If
        Else
            If inputs(3).isConnected Then
                outputs(0).setValue(inputs(3).getValue, inputs(3).connectedPins(0).pinFormat)
            Else
                outputs(0).setValue(inputs(3).getValue, valueType.valInt16)
            End If
        End If

    End Sub

End Class

Public Class ifGreaterNode
    Inherits node


    Public Sub New()
        MyBase.New()

        Name = "If Greater"

        inputFormat = valueType.valDouble
        outputFormat = valueType.valDouble

        addInput("Value A")
        addInput("Value B")
        addInput("Then")
        addInput("Else")
        addOutput("Result")


        Me.tooltip = "If Value A is greater than Value B, Output whatever is connected to ""Then"".
If it's not then output whatever is connected to ""Else""."

    End Sub

    Public Overrides Sub process()

        ' The test is strict, so equal values take the Else branch; an unlinked branch is sent in
        ' outputFormat, which is valDouble here rather than the valInt16 used by ifEqualNode.
        If inputs(0).getValue > inputs(1).getValue Then
            If inputs(2).isConnected Then
                outputs(0).setValue(inputs(2).getValue, inputs(2).connectedPins(0).pinFormat)
            Else
                outputs(0).setValue(inputs(2).getValue, outputFormat)
            End If
        Else
            If inputs(3).isConnected Then
                outputs(0).setValue(inputs(3).getValue, inputs(3).connectedPins(0).pinFormat)
            Else
                outputs(0).setValue(inputs(3).getValue, outputFormat)
            End If
        End If

    End Sub

End Class
#End Region

#Region "Shapes"

Public Class squareNode
    Inherits node

    Public Sub New()
        MyBase.New()

        outputFormat = valueType.valDouble
        inputFormat = valueType.valDouble

        Name = "Square"

        addInput("Phase", True)


        addOutput("X", True)
        addOutput("Y", True)

        Me.tooltip = "Generates X,Y coordinates for a square pattern with current position" & vbCrLf & _
            "determined by the input phase."
    End Sub

    Public Overrides Sub process()
        ' Only the fractional part of the phase matters, so 1.3 acts like 0.3. The four quarter
        ' ranges walk the edges of a unit square centered on the origin, starting at (-0.5,-0.5)
        ' and moving right, up, left and then back down.
        Dim tempPhase As Double = inputs(0).getValue Mod 1
        Dim tempX As Double
        Dim tempY As Double

        If tempPhase < 0.25 Then
            tempX = tempPhase / 0.25 - 0.5
            tempY = -0.5
        ElseIf tempPhase < 0.5 Then
            tempX = 0.5
            tempY = (tempPhase - 0.25) / 0.25 - 0.5
        ElseIf tempPhase < 0.75 Then
            tempX = 1 - (tempPhase - 0.5) / 0.25 - 0.5
            tempY = 0.5
        Else
            tempX = -0.5
            tempY = 1 - (tempPhase - 0.75) / 0.25 - 0.5
        End If

        outputs(0).setValue(tempX, outputFormat)
        outputs(1).setValue(tempY, outputFormat)
    End Sub

    Public Overrides Sub modify(ByVal loc As PointF)

    End Sub

End Class

#End Region

#Region "Variables"

''' <summary>
''' Reads a named variable from a list shared through setVariables; the node stores only the name
''' and a cached reference to the matching entry.
''' </summary>
Public Class getVariableNode
    Inherits node

    Dim varValue As Double
    Private varName As String
    Private var As sharedVariable
    Private sharedVariables As New List(Of sharedVariable)

    Public Sub New()
        MyBase.New()

        outputFormat = valueType.valDynamic

        Name = "Get Variable"
        addOutput("Value")

        Me.tooltip() = "Gets the value of a stored variable."

    End Sub


    Public Overrides Sub process()

        ' While no variable is cached, a pass only looks it up and writes nothing, so a name
        ' restored by setState first produces output on the following process call.
        If Not IsNothing(var) Then
            outputs(0).setValue(var.value, var.type)
        Else
            var = getVariable(varName)
        End If


    End Sub

    Public Overrides Sub modify(ByVal loc As PointF)

        If bounds.Contains(loc) Then

            Dim tempDialog As New textDialog(varName, "Input Name")

            If tempDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                ' The entered name is passed through common.RemoveIllegalXMLCharacters, shown as
                ' the subtitle and resolved at once; an unknown name leaves var as Nothing.
                varName = common.RemoveIllegalXMLCharacters(tempDialog.Value)
                SubTitle = varName
                var = getVariable(varName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Linear search that returns the first entry whose name matches exactly, or Nothing when none
    ''' does.
    ''' </summary>
    Private Function getVariable(ByVal name As String) As sharedVariable

        For x = 0 To sharedVariables.Count - 1
            If sharedVariables(x).name = name Then Return sharedVariables(x)
        Next

        Return Nothing

    End Function

    Public Overrides Sub setState(ByVal state As List(Of container.nameValuePair))
        For Each pair In state
            If pair.name = "varName" Then
                varName = pair.value
                SubTitle = varName
            End If
        Next
    End Sub

    Public Overrides Function getState() As List(Of Valnevo.container.nameValuePair)
        Dim lst As New List(Of container.nameValuePair)
        Dim pair As New container.nameValuePair
        pair.name = "varName"
        ' The name is XML-escaped when saved, while setState stores the pair value as it is given.
        pair.value = System.Security.SecurityElement.Escape(varName)
        lst.Add(pair)

        Return lst

    End Function

    ''' <summary>
    ''' Keeps the caller's list reference instead of copying it, so variables added to that list
    ''' later can still be found by name.
    ''' </summary>
    Public Sub setVariables(ByVal lst As List(Of sharedVariable))
        sharedVariables = lst
    End Sub

End Class

#End Region
