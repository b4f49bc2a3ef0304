''' <summary>
''' Implements the node types of a patch graph: each constructor sets the pin format before it adds
''' pins, and process reads input pins and writes output pins through setValue. Get and Set Variable
''' nodes exchange values through sharedVariable records. These records sit in a list handed in by
''' setVariables and are matched by name. Effect Output and Fixture Defaults keep one trailing
''' unlinked input as a free slot, and Effect Input keeps one such output; connected adds the slot
''' and disconnected trims it. getValues and setValues pass data to and from the caller outside
''' processing, while the remaining nodes compute their outputs from current inputs.
''' </summary>
Public Class GetVariableNode
    Inherits Node

    Dim varValue As Double
    Dim varName As String
    Dim var As sharedVariable
    ''' <summary>
    ''' List searched by name; setVariables replaces it with the caller's list reference, so nodes
    ''' given the same list see the same records.
    ''' </summary>
    Dim sharedVariables As New List(Of sharedVariable)

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        outputFormat = NodePin.ValueType.valDynamic
        Name = "Get Variable"
        addOutput("Value")
        tooltip = "Gets the value of a stored variable."
        editable = True
    End Sub

    Public Overrides Sub process()
        ' Until var is resolved nothing is written and the lookup below runs instead, so the
        ' output starts updating on the process call after the variable first appears in the list.
        If Not IsNothing(var) Then
            outputs(0).setValue(var.value, var.type, False)
        Else
            var = getVariable(varName)
        End If
    End Sub

    Public Overrides Sub modify(loc As PointF)
        If bounds.Contains(loc) Then
            Dim newName As New TextDialog(varName, "Input Name")
            If newName.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' An empty name is rejected along with one failing IsAlphaNumeric; on rejection
                ' the previous name and var are kept.
                If IsAlphaNumeric(newName.Value) And newName.Value.Length > 0 Then
                    varName = newName.Value
                    subtitle = varName
                    ' May return Nothing when no Set Variable node has created this name yet;
                    ' process keeps retrying the lookup.
                    var = getVariable(varName)
                Else
                    MsgBox("Variables may only contain letters, numbers, underscores, and spaces.", MsgBoxStyle.Exclamation)
                End If
            End If
            newName.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Linear search comparing names with =; the first match wins, and Nothing is returned when the
    ''' name is absent or the list is empty.
    ''' </summary>
    Private Function getVariable(searchName As String) As sharedVariable
        For index = 0 To sharedVariables.Count - 1
            If sharedVariables(index).name = searchName Then
                Return sharedVariables(index)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Restores only the name; var stays unresolved here and is looked up lazily in process.
    ''' </summary>
    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))
        For Each nv In state
            If nv.name = "varName" Then
                varName = nv.value
                subtitle = varName
            End If
        Next
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        Dim lst As New List(Of Container.nameValuePair)
        Dim nv As Container.nameValuePair
        nv.name = "varName"
        ' Replaces XML special characters such as < and & with entities; setState assigns the
        ' stored value back unchanged.
        nv.value = System.Security.SecurityElement.Escape(varName)
        lst.Add(nv)
        Return lst
    End Function

    Public Sub setVariables(lst As System.Collections.Generic.List(Of sharedVariable))
        sharedVariables = lst
    End Sub

End Class

''' <summary>
''' Writes its input into a named sharedVariable and creates the record in the shared list when the
''' name is new, so Get Variable nodes holding the same list can read it.
''' </summary>
Public Class SetVariableNode
    Inherits Node

    Dim varValue As Double
    Dim varName As String
    Dim sharedVariables As New List(Of sharedVariable)
    Dim Var As sharedVariable

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        inputFormat = NodePin.ValueType.valDynamic
        Name = "Set Variable"
        addInput("Value")
        tooltip = "Set a the value of a variable to be used elsewhere in the node system."
        editable = True
    End Sub

    Public Overrides Sub process()
        If Not IsNothing(Var) Then
            ' The pin format is copied along with the value, so the getter outputs it with the
            ' same type that was fed in.
            Var.value = inputs(0).getValue
            Var.type = inputs(0).pinFormat
        End If
    End Sub

    Public Overrides Sub modify(loc As PointF)
        If bounds.Contains(loc) Then
            Dim newName As New TextDialog(varName, "Input Name")
            If newName.ShowDialog = Windows.Forms.DialogResult.OK Then
                If IsAlphaNumeric(newName.Value) And newName.Value.Length > 0 Then
                    varName = newName.Value
                    subtitle = varName
                    Var = getVariable(varName)
                Else
                    MsgBox("Variables may only contain letters, numbers, underscores, and spaces.", MsgBoxStyle.Exclamation)
                End If
                ' Runs for any OK result, so a record for the current varName is created if
                ' missing and Var is then re-resolved from the list.
                If Not variableExists(varName) Then
                    Dim nv As New sharedVariable
                    nv.name = varName
                    sharedVariables.Add(nv)
                End If
                Var = getVariable(varName)
            End If
            newName.Dispose()
        End If
    End Sub

    Private Function variableExists(searchName As String) As Boolean
        For index = 0 To sharedVariables.Count - 1
            If sharedVariables(index).name = searchName Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function getVariable(searchName As String) As sharedVariable
        For index = 0 To sharedVariables.Count - 1
            If sharedVariables(index).name = searchName Then
                Return sharedVariables(index)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the getter, restoring state creates the record if needed and resolves Var at once, so
    ''' the first process call after loading already writes.
    ''' </summary>
    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))
        For Each nv In state
            If nv.name = "varName" Then
                varName = nv.value
                subtitle = varName
                If Not variableExists(varName) Then
                    Dim nvar As New sharedVariable
                    nvar.name = varName
                    sharedVariables.Add(nvar)
                End If
                Var = getVariable(varName)
            End If
        Next
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        Dim lst As New List(Of Container.nameValuePair)
        Dim nv As Container.nameValuePair
        nv.name = "varName"
        nv.value = System.Security.SecurityElement.Escape(varName)
        lst.Add(nv)
        Return lst
    End Function

    Public Sub setVariables(lst As System.Collections.Generic.List(Of sharedVariable))
        sharedVariables = lst
    End Sub
End Class

''' <summary>
''' One named value cell shared between setter and getter nodes; type carries the pin format of the
''' value last written.
''' </summary>
Public Class sharedVariable
    Public name As String
    Public value As Double
    Public type As NodePin.ValueType
End Class

''' <summary>
''' Collects per-attribute defaults: each linked input is renamed to an attribute chosen from the
''' fixture's AttributeNode, and one trailing unlinked input is kept as the free slot.
''' </summary>
Public Class DefaultsNode
    Inherits Node

    Dim nodes As List(Of Node)
    ''' <summary>
    ''' True until the first getValues call, which does the one-time pin cleanup.
    ''' </summary>
    Dim bInit As Boolean = True

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        nodes = container.Nodes
        Name = "Fixture Defaults"
        addInput("Add Attribute")
        tooltip = "Define what attibutes for this fixture will default to."
    End Sub

    Public Overrides Sub process()
        'This node doesn't do anything during processing.
    End Sub

    Public Overrides Sub connected(p As NodePin)
        MyBase.connected(p)
        Dim effectNode As Node = Nothing
        ' Takes the first AttributeNode in the container's node list.
        For index = 0 To nodes.Count - 1
            'Find the attribute node that represents the fixture's attributes.
            If TypeOf (nodes(index)) Is AttributeNode Then
                effectNode = nodes(index)
                Exit For
            End If
        Next
        Dim lst = New List(Of String)
        'Make a list of all the fixture's possible attributes.
        Dim ps = New List(Of NodePin)
        effectNode.getPins(ps)
        If ps.Count > 1 Then
            ' The Count - 2 bound skips the last pin; with pins A, B and C, all outputs, only A
            ' and B are offered as choices.
            For index = 0 To ps.Count - 2
                If ps(index).Direction = NodePin.PinDirection.output Then
                    lst.Add(ps(index).Name)
                End If
            Next
        End If
        If lst.Count > 0 Then
            Dim lstDialog = New ListDialog(lst)
            'Let the user choose which attribute to set as a default value.
            If lstDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                p.Name = lstDialog.value
                ' A new free pin is added only when the last input is now linked, so choosing a
                ' name for an earlier pin does not add one.
                If inputs(inputs.Count - 1).ConnectedPins.Count > 0 Then
                    addInput("Add Attribute")
                End If
            End If
            lstDialog.Dispose()
        Else
            MsgBox("Adding a default attribute requires at least one fixture attribute")
            ' Removes the most recent link on p, undoing the connection that caused this call.
            p.Disconnect(p.ConnectedPins(p.ConnectedPins.Count - 1), False)
        End If
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)
        p.pinFormat = NodePin.ValueType.valInt16
        If inputs.Count > 1 Then
            ' Trims trailing pins while the one before the last is unlinked, never going below one
            ' pin. Example: with A linked, B just unlinked and a free pin, the free pin is
            ' removed, the loop stops because A is linked, and B is renamed to become the free
            ' slot.
            While inputs(inputs.Count - 2).ConnectedPins.Count <= 0
                inputs.RemoveAt(inputs.Count - 1)
                If inputs.Count = 1 Then
                    Exit While
                End If
            End While
        End If
        inputs(inputs.Count - 1).Name = "Add Attribute"
    End Sub

    'Convert attributes to an array of name/value pairs.
    Public Function getValues() As NameValue()
        ' Pins loaded without links are dropped once, then a fresh free pin is appended, so the
        ' last pin is the slot that the array below leaves out.
        If bInit Then 'On first run, we clean up any loose attribute pins.
            If inputs.Count > 1 Then
                For index = inputs.Count - 1 To 0 Step -1
                    If inputs(index).ConnectedPins.Count = 0 Then
                        inputs.RemoveAt(index)
                    End If
                Next
                addInput("Add Attribute")
            End If
            bInit = False
        End If
        ' VB array sizes are upper bounds, so Count - 2 gives Count - 1 elements, dropping the
        ' trailing free pin; with a single input the array is empty.
        Dim values(inputs.Count() - 2) As NameValue
        For index = 0 To inputs.Count - 2
            Dim iv As New NameValue
            iv.name = inputs(index).Name
            iv.value = inputs(index).getValue
            values(index) = iv
        Next
        Return values
    End Function

    Public Structure NameValue
        Dim name As String
        Dim value As Integer
    End Structure
End Class

''' <summary>
''' Exposes three levels from AudioIn as doubles; with no AudioIn attached, process leaves the
''' outputs unchanged.
''' </summary>
Public Class AudioInputNode
    Inherits Node

    Public AudioIn As AudioInput

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        outputFormat = NodePin.ValueType.valDouble
        Name = "Audio Input"
        addOutput("Combined")
        addOutput("Left")
        addOutput("Right")
        tooltip = "Get the audio input values in a 0 to 1 value."
    End Sub

    Public Overrides Sub process()
        If Not IsNothing(AudioIn) Then
            ' Levels are divided by 65535, so a level of 65535 gives 1.0 and 32768 gives about
            ' 0.5.
            outputs(0).setValue(AudioIn.audioLevel / 65535, outputFormat, False)
            outputs(1).setValue(AudioIn.audioLevelLeft / 65535, outputFormat, False)
            outputs(2).setValue(AudioIn.audioLevelRight / 65535, outputFormat, False)
        End If
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub
End Class

Public Class RoundNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Name = "Round"
        inputFormat = NodePin.ValueType.valDouble
        outputFormat = NodePin.ValueType.valDouble
        addInput("Value")
        addOutput("Result")
        tooltip = "Round the input value to the nearest integer."
    End Sub

    Public Overrides Sub process()
        ' Math.Round by default rounds halves to the even neighbour: 2.5 gives 2 and 3.5 gives 4.
        outputs(0).setValue(Math.Round(inputs(0).getValue), NodePin.ValueType.valDouble, False)
    End Sub
End Class

Public Class RemainderNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Name = "Remainder"
        inputFormat = NodePin.ValueType.valDouble
        outputFormat = NodePin.ValueType.valDouble
        addInput("Value A")
        addInput("Value B")
        addOutput("Result")
        tooltip = "Divide the Value A by the Value B and output the remainder."
    End Sub

    Public Overrides Sub process()
        ' A zero divisor yields 0 rather than the NaN that Mod on doubles would give.
        If inputs(1).getValue = 0 Then
            outputs(0).setValue(0, NodePin.ValueType.valDouble, False)
        Else
            ' VB Mod keeps the sign of the dividend: 7.5 Mod 2 is 1.5 and -7 Mod 3 is -1.
            outputs(0).setValue(inputs(0).getValue Mod inputs(1).getValue, NodePin.ValueType.valDouble, False)
        End If
    End Sub
End Class

Public Class CircleNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        outputFormat = NodePin.ValueType.valDouble
        inputFormat = NodePin.ValueType.valDouble
        Name = "Circle"
        addInput("Phase")
        addOutput("X")
        addOutput("Y")
        tooltip = "Generate a circle pattern and output the X,Y coordinates" & vbCrLf & " based on the phase, or completion percentage of the effect."
    End Sub

    Public Overrides Sub process()
        ' Phase wraps to one turn before it is scaled to degrees: phase 1.25 becomes 0.25, giving
        ' 90 degrees.
        Dim degree = (inputs(0).getValue Mod 1.0) * 360.0
        Dim toRad = Math.PI / 180
        Dim x, y As Double
        ' Each quadrant shifts the angle back into 0 to 90 degrees and swaps or negates sin and
        ' cos, which yields the cosine and sine of the full angle. Phase 0.25 is 90 degrees and
        ' takes the second branch, giving x = -sin 0 = 0 and y = cos 0 = 1.
        If degree < 90 Then
            x = Math.Cos(degree * toRad)
            y = Math.Sin(degree * toRad)
        ElseIf degree < 180 Then
            x = -Math.Sin((degree - 90) * toRad)
            y = Math.Cos((degree - 90) * toRad)
        ElseIf degree < 270 Then
            x = -Math.Cos((degree - 180) * toRad)
            y = -Math.Sin((degree - 180) * toRad)
        ElseIf degree < 360 Then
            x = Math.Sin((degree - 270) * toRad)
            y = -Math.Cos((degree - 270) * toRad)
        End If
        outputs(0).setValue(x, outputFormat, False)
        outputs(1).setValue(y, outputFormat, False)
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub
End Class

Public Class RandomNode
    Inherits Node

    Dim seed As Integer = 0
    Dim rnd As New Random

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        inputFormat = NodePin.ValueType.valDouble
        outputFormat = NodePin.ValueType.valDouble
        Name = "Random"
        addInput("Seed")
        addOutput("Value")
        tooltip = "Generates a pseudo-random value based on a given input seed value."
    End Sub

    Public Overrides Sub process()
        ' The seed input is scaled by 10000 and rounded by CInt, so seeds 0.5 and 0.50004 both
        ' give 5000; CInt throws when the result is beyond the Integer range.
        Dim ns = CInt(inputs(0).getValue * 10000.0)
        ' A non-negative seed rebuilds the generator on every call, so the same seed always yields
        ' the same value. A negative seed keeps the previous generator, whose sequence then
        ' advances on each call.
        If ns >= 0 Then
            seed = ns
            rnd = New Random(seed)
        End If
        outputs(0).setValue(rnd.NextDouble, outputFormat, False)
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)
    End Sub
End Class

Public Class SquareNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        'Many nodes support both integer and floating point types, but some work only with floating point.
        outputFormat = NodePin.ValueType.valDouble
        inputFormat = NodePin.ValueType.valDouble
        Name = "Square"
        addInput("Phase")
        addOutput("X")
        addOutput("Y")
        tooltip = "Generates X,Y coordinates for a square pattern with current position" & vbCrLf & "determined by the input phase."
    End Sub

    Public Overrides Sub process()
        'Value between 0 and 1 based on position in square pattern clockwise from top-left.
        Dim pos = inputs(0).getValue Mod 1.0
        Dim x, y As Double
        ' Each quarter of the phase walks one side of a unit square centred on 0. For example, pos
        ' 0.375 lies halfway through the second quarter, giving x = 0.5 and y = (0.125 / 0.25) -
        ' 0.5 = 0.
        If pos < 0.25 Then
            x = (pos / 0.25) - 0.5
            y = -0.5
        ElseIf pos < 0.5 Then
            x = 0.5
            y = ((pos - 0.25) / 0.25) - 0.5
        ElseIf pos < 0.75 Then
            x = 1.0 - ((pos - 0.5) / 0.25) - 0.5
            y = 0.5
        Else
            x = -0.5
            y = 1.0 - ((pos - 0.75) / 0.25) - 0.5
        End If
        outputs(0).setValue(x, outputFormat, False)
        outputs(1).setValue(y, outputFormat, False)
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)
    End Sub
End Class

Public Class EffectSettingsNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        inputFormat = NodePin.ValueType.valDouble
        Name = "Effect Settings"
        addInput("Rate")
        tooltip = "Settings that adjust how this effect operates." & vbCrLf & "Rate adjusts the playback rate of this effect."
    End Sub

    Public Overrides Sub process()

    End Sub

    ''' <summary>
    ''' Callers read the rate through here; when Rate is unlinked, 1.0 is returned instead of the
    ''' pin's own value.
    ''' </summary>
    Public Function getRate() As Double
        Dim rate As Double
        If inputs(0).IsConnected Then
            rate = inputs(0).getValue
        Else
            rate = 1.0
        End If
        Return rate
    End Function
End Class

Public Class SineWaveNode
    Inherits Node

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        outputFormat = NodePin.ValueType.valDouble
        inputFormat = NodePin.ValueType.valDouble
        Name = "Sine Wave"
        addInput("Phase")
        addOutput("Value")
        tooltip = "Generates a 0.0 to 1.0 sine wave with phase based on a given input value."
    End Sub

    Public Overrides Sub process()
        ' The sine of the phase in turns is halved to the range -0.5 to 0.5 and shifted up: phase
        ' 0 gives 0.5, 0.25 gives 1.0 and 0.75 gives 0.0.
        Dim s As Double = Math.Sin(CDbl(inputs(0).getValue) * CDbl(2 * Math.PI)) / 2
        outputs(0).setValue(s + 0.5, outputFormat, False)
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub
End Class

''' <summary>
''' Outputs 0 to 3 carry values stored by setValues, and outputs from index 4 on are user controls
''' in the same order as controls. The last output is kept unlinked as the free control slot.
''' </summary>
Public Class EffectInputNode
    Inherits Node

    'In a patch, EffectOutput nodes supply information to the lighting system.
    'Processing is done out of order from the user's perspective, so input node
    'values are set before processing begins. Call setValues to set input values.
    Dim mTotalFixtures As Double
    Dim mCurrentFixture As Double
    Dim mStepProgress As Double
    Dim mPhase As Double
    ''' <summary>
    ''' controls(i) belongs to outputs(i + 4); process, getControls and getState all rely on that
    ''' alignment.
    ''' </summary>
    Dim controls As New List(Of effectContainer.EffectInput)

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        outputFormat = NodePin.ValueType.valDouble
        Name = "Effect Input"
        ' The format changes between addOutput calls, so the first two outputs are valInt16 and
        ' the rest are valDouble.
        outputFormat = NodePin.ValueType.valInt16
        addOutput("Total Fixtures")
        addOutput("Current Fixture")
        outputFormat = NodePin.ValueType.valDouble
        addOutput("Step Progress")
        addOutput("Phase")
        addOutput("User Input")
        tooltip = "Information Valnevo supplies to the effect."
    End Sub

    Public Overrides Sub connected(p As NodePin)
        MyBase.connected(p)
        Dim userOutput As Boolean = False
        For index = 0 To outputs.Count - 1
            'Check if the connected pin is a user input.
            If p Is outputs(index) And index > 3 Then
                userOutput = True
                Exit For
            End If
        Next
        ' Only the first link on a pin opens the dialog; further links from the same pin leave its
        ' control unchanged.
        If p.ConnectedPins.Count = 1 Then
            Dim ui As New EffectInputDialog
            'Show dialogs when a new pin other than a built-in one is connected.
            If userOutput = True AndAlso ui.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim ctrlName = ui.inputName
                If IsAlphaNumeric(ctrlName) And ctrlName.Length > 0 Then
                    Dim ec As New effectContainer.EffectInput
                    ec.type = ui.inputType
                    ec.pin = p
                    Dim updated As Boolean = False
                    'Update an existing effect if pin already exists.
                    'This can happen when an input is disconnected and then reconnected.
                    For index = 0 To controls.Count - 1
                        ' Entries are matched by pin reference, so a reconnected pin replaces its
                        ' old entry rather than adding a duplicate and a second free pin.
                        If controls(index).pin Is ec.pin Then
                            controls(index) = ec
                            updated = True
                        End If
                    Next
                    If Not updated Then
                        controls.Add(ec)
                        addOutput("New Control")
                    End If
                    p.Name = ctrlName
                Else
                    MsgBox("Attributes may only contain letters, numbers, underscores, and spaces.", MsgBoxStyle.Exclamation)
                    ' Removes the pin's only link so that no unnamed control is kept.
                    p.Disconnect(p.ConnectedPins(0), False)
                End If
            End If
            ui.Dispose()
        End If
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)
        'Add this part to delete unwanted custom controls.
        If p.ConnectedPins.Count = 0 Then
            For Each ec In controls
                ' Only the control on the last control pin, which is second to last among the
                ' outputs, is dropped here; the loop below trims the rest.
                If ec.pin Is p AndAlso p Is outputs(outputs.Count - 2) Then
                    controls.Remove(ec)
                    Exit For
                End If
            Next
        End If
        ' Trims trailing outputs while the one before the last is unlinked, stopping at 5 outputs:
        ' the four built-ins plus the free slot. Each removal also cuts controls so it never holds
        ' more entries than outputs.Count - 5.
        Do Until outputs(outputs.Count - 2).ConnectedPins.Count > 0 Or outputs.Count = 5
            outputs.RemoveAt(outputs.Count - 1)
            If controls.Count > outputs.Count - 5 Then controls.RemoveAt(controls.Count - 1)
            If outputs.Count = 5 Then Exit Do
        Loop
        ' The last remaining output becomes the free slot.
        outputs(outputs.Count - 1).Name = "New Control"
    End Sub

    Public Overrides Sub process()
        If Not IsNothing(outputs) AndAlso outputs.Count > 0 Then
            outputs(0).setValue(mTotalFixtures, outputs(0).pinFormat, False)
            outputs(1).setValue(mCurrentFixture, outputs(1).pinFormat, False)
            outputs(2).setValue(mStepProgress, outputs(2).pinFormat, False)
            outputs(3).setValue(mPhase, outputs(3).pinFormat, False)
            ' Control outputs are written only when every control has its pin and the free slot
            ' exists; otherwise only the four built-ins update.
            If outputs.Count = controls.Count + 5 Then
                For index = 0 To controls.Count - 1
                    outputs(index + 4).setValue(controls(index).value, outputs(index + 4).pinFormat, False)
                Next
            End If
        End If
    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub

    Public Function getControls() As List(Of Tuple(Of String, EffectUI.uiType))
        Dim lst = New List(Of Tuple(Of String, EffectUI.uiType))
        ' The Count - 2 bound skips the free slot; a pin with no controls entry is reported as a
        ' Fader.
        For index = 4 To outputs.Count - 2
            If controls.Count > (index - 4) Then
                lst.Add(New Tuple(Of String, EffectUI.uiType)(outputs(index).Name, controls(index - 4).type))
            Else
                lst.Add(New Tuple(Of String, EffectUI.uiType)(outputs(index).Name, EffectUI.uiType.Fader))
            End If
        Next
        Return lst
    End Function

    Public Sub setValues(totalFixtures As Integer, currentFixture As Integer, stepProgress As Double, phase As Double, controlVals As List(Of Double))
        mTotalFixtures = totalFixtures
        mCurrentFixture = currentFixture
        mStepProgress = stepProgress
        mPhase = phase
        ' When the counts differ, controls is resized to match, keeping existing entries and
        ' appending blank ones. The incoming values are not stored on that call and are applied on
        ' a later call where the counts match.
        If controls.Count <> controlVals.Count Then
            Dim newControls As New List(Of effectContainer.EffectInput)
            For index = 0 To controlVals.Count - 1
                If index < controls.Count Then
                    newControls.Add(controls(index))
                Else
                    Dim newCtrl As New effectContainer.EffectInput
                    newControls.Add(newCtrl)
                End If
            Next
            controls = newControls
        Else
            For index = 0 To controlVals.Count - 1
                Dim ctrl = controls(index)
                ctrl.value = controlVals(index)
                ' The edited element is written back, which is needed for the change to reach the
                ' list when EffectInput is a value type.
                controls(index) = ctrl
            Next
        End If
    End Sub

    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Valnevo.Container.nameValuePair))
        ' One control is created per saved pair, in saved order, with only its type restored; no
        ' pin is set on these entries here.
        controls.Clear()
        For Each nv In state
            Dim ec As New effectContainer.EffectInput
            ec.type = CType(CInt(nv.value), EffectUI.uiType)
            controls.Add(ec)
        Next
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Valnevo.Container.nameValuePair)
        Dim state As New List(Of Valnevo.Container.nameValuePair)
        For index = 0 To controls.Count - 1
            Dim nv As New Valnevo.Container.nameValuePair
            nv.name = outputs(index + 4).Name
            ' Each pair's name is the control's output pin name, and its value is the uiType as an
            ' integer, the form that setState parses.
            nv.value = CInt(controls(index).type).ToString
            state.Add(nv)
        Next
        Return state
    End Function
End Class

''' <summary>
''' Each linked input becomes a named attribute value. The first input takes valDouble from
''' inputFormat, while pins added later are set to valInt16, and the trailing unlinked input is the
''' free slot.
''' </summary>
Public Class EffectOutputNode
    Inherits Node

    ''' <summary>
    ''' True until the first getValues call, which does the one-time pin cleanup.
    ''' </summary>
    Dim initializing As Boolean = True

    Public Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        inputFormat = NodePin.ValueType.valDouble
        Name = "Effect Output"
        addInput("Add Attribute")
        tooltip = "Input values that will be mapped to fixture attributes modified by this effect."
    End Sub

    Public Overrides Sub process()

    End Sub

    Public Overrides Sub connected(p As NodePin)
        MyBase.connected(p)
        Dim attrName As String
        attrName = InputBox("Output Attribute Name")
        ' A cancelled InputBox returns an empty string, which fails the length check and is
        ' treated like an invalid name.
        If IsAlphaNumeric(attrName) And attrName.Length > 0 Then
            p.Name = attrName
            ' Only a link on the free last pin adds a new free pin.
            If p Is inputs(inputs.Count - 1) Then
                addInput("Add Attribute")
                inputs(inputs.Count - 1).pinFormat = NodePin.ValueType.valInt16
            End If
        Else
            MsgBox("Attributes may only contain letters, numbers, underscores, and spaces.", MsgBoxStyle.Exclamation)
            ' Removes the first link on p so that no unnamed attribute is kept.
            p.Disconnect(p.ConnectedPins(0), False)
        End If
    End Sub

    Public Overrides Sub disconnected(p As NodePin)
        MyBase.disconnected(p)
        p.pinFormat = NodePin.ValueType.valInt16
        If inputs.Count > 1 Then
            ' Same trimming as in Fixture Defaults: trailing pins are removed while the one before
            ' the last is unlinked, keeping at least one pin.
            While inputs(inputs.Count - 2).ConnectedPins.Count <= 0
                inputs.RemoveAt(inputs.Count - 1)
                If inputs.Count = 1 Then
                    Exit While
                End If
            End While
        End If
        inputs(inputs.Count - 1).Name = "Add Attribute"
    End Sub

    'Convert attributes to an easier to use array.
    Public Function getValues() As NodeValueOutput()
        ' Runs once: unlinked inputs are removed, and a free pin is added only if no remaining pin
        ' still carries the free-slot name.
        If initializing Then 'On first run, we clean up any loose attribute pins.
            If inputs.Count > 1 Then
                For index = inputs.Count - 1 To 0 Step -1
                    If inputs(index).ConnectedPins.Count = 0 Then
                        inputs.RemoveAt(index)
                    End If
                Next
            End If
            Dim ctl As Boolean = False
            For index = 0 To inputs.Count - 1
                If inputs(index).Name = "Add Attribute" Then
                    ctl = True
                End If
            Next
            If Not ctl Then
                addInput("Add Attribute")
                inputs(inputs.Count - 1).pinFormat = NodePin.ValueType.valInt16
            End If
            initializing = False
        End If
        ' The Count - 2 upper bound leaves out the last input; with inputs Dimmer, Pan and the
        ' free pin, this returns two entries.
        Dim values(inputs.Count - 2) As NodeValueOutput
        For index = 0 To inputs.Count - 2
            Dim o As NodeValueOutput
            o.name = inputs(index).Name
            o.value = inputs(index).getValue
            values(index) = o
        Next
        Return values
    End Function

    Public Structure NodeValueOutput
        Dim value As Integer
        Dim name As String
    End Structure

End Class
