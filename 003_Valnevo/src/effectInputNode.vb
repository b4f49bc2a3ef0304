''' <summary>
''' Exposes the values the host passes into an effect as output pins: fixture count, current
''' fixture, step progress, phase, and any number of user controls. Outputs 0 to 3 are fixed. Index
''' 4 onward are user-control pins, and the last of these is always an unnamed placeholder. The
''' controls list runs parallel to these pins, with controls(i) belonging to outputs(i + 4).
''' Connecting a control pin prompts for its name and type, and disconnecting trims trailing unused
''' pins. The host fills values through setValues before process copies them onto the pins, and
''' getState/setState persist only each control's type.
''' </summary>
Public Class effectInputNode
    Inherits node

    Private TotalFixtures As Double
    Private CurrentFixture As Double
    Private StepProgress As Double
    Private Phase As Double
    ''' <summary>
    ''' Holds one entry per named user-control pin, excluding the trailing placeholder. Several
    ''' methods depend on it being kept the same length as outputs.Count - 5.
    ''' </summary>
    Private controls As New List(Of effectContainer.EffectInput)

    Public Sub New()
        Me.outputFormat = nodePin.valueType.valDouble
        Me.Name = "Effect Input"
        ' The format is switched between addOutput calls, so the two fixture-count pins and the
        ' later pins are created after different format settings.
        Me.outputFormat = nodePin.valueType.valInt16
        Me.addOutput("Total Fixtures", True)
        Me.addOutput("Current Fixture", True)
        Me.outputFormat = nodePin.valueType.valDouble
        Me.addOutput("Step Progress", True)
        Me.addOutput("Phase", True)
        Me.addOutput("User Input", True)
        Me.tooltip = "Information Valnevo supplies to the effect."
    End Sub

    Public Overrides Sub connected(p As nodePin)
        MyBase.connected(p)

        Dim addNewOutput As Boolean = False
        For i As Integer = 0 To Me.outputs.Count - 1
            ' Only pins past index 3 are user controls; connecting one of the four fixed outputs
            ' never opens the dialog.
            If p Is Me.outputs(i) And i > 3 Then
                addNewOutput = True
                Exit For
            End If
        Next

        ' The connection count is checked because the base connected handler can fire during a
        ' connect. The dialog is only shown when the pin really has a link.
        If p.connectedPins.Count > 0 Then
            Using iForm As New effectInputDialog()
            If addNewOutput Then
                If iForm.ShowDialog() = DialogResult.OK Then
                    Dim inputName As String = common.RemoveIllegalXMLCharacters(iForm.inputName)
                    Dim eInput As New effectContainer.EffectInput
                    eInput.type = iForm.inputType
                    Dim ctlFound As Boolean = False

                    For i = 0 To Me.outputs.Count - 1
                        If Me.outputs(i).id = p.id Then
                            ' When a control already exists for this pin (reconnecting a named
                            ' pin), it is replaced in place. Connecting the placeholder instead
                            ' appends a control and a fresh placeholder pin.
                            If Me.controls.Count > i - 4 Then
                                Me.controls(i - 4) = eInput
                                ctlFound = True
                            End If
                            Exit For
                        End If
                    Next

                    If Not ctlFound Then
                        Me.controls.Add(eInput)
                        Me.addOutput("New Control", True)
                    End If

                    p.Name = inputName
                End If
            End If
            End Using
        End If
    End Sub

    Public Overrides Sub disconnected(p As nodePin)
        MyBase.disconnected(p)

        ' Removes trailing pins until the second-to-last output is connected or only the four
        ' fixed pins plus one control slot remain. Example: with 7 outputs where index 5 was just
        ' disconnected and index 4 is still linked, index 6 is removed and controls drops from 2
        ' to 1. The loop then stops, and index 5 becomes the placeholder.
        Do Until Me.outputs(Me.outputs.Count - 2).connectedPins.Count > 0 Or Me.outputs.Count = 5
            Me.outputs.RemoveAt(Me.outputs.Count - 1)
            If Me.controls.Count > Me.outputs.Count - 5 Then Me.controls.RemoveAt(Me.controls.Count - 1)
            If Me.outputs.Count = 5 Then Exit Do
        Loop

        Me.outputs(Me.outputs.Count - 1).Name = "New Control"
    End Sub

    Public Overrides Sub process()

        If Not Me.outputs Is Nothing AndAlso Me.outputs.Count > 0 Then

            Me.outputs(0).setValue(Me.TotalFixtures, Me.outputs(0).pinFormat)
            Me.outputs(1).setValue(Me.CurrentFixture, Me.outputs(1).pinFormat)
            Me.outputs(2).setValue(Me.StepProgress, Me.outputs(2).pinFormat)
            Me.outputs(3).setValue(Me.Phase, Me.outputs(3).pinFormat)

            ' Control values are only copied when every control pin plus one placeholder is
            ' present. While the list and pins disagree in size, the controls are simply not
            ' output.
            If Me.outputs.Count = Me.controls.Count + 5 Then
                For i As Integer = 0 To Me.controls.Count - 1
                    Me.outputs(i + 4).setValue(Me.controls(i).value, Me.outputs(i + 4).pinFormat)
                Next
            End If
        End If

    End Sub

    Public Overrides Sub modify(loc As System.Drawing.PointF)

    End Sub

    Public Function getControls() As List(Of Tuple(Of String, EffectUI.uiType))
        Dim outCode As New List(Of Tuple(Of String, EffectUI.uiType))

        ' Stops at Count - 2 to leave out the trailing placeholder pin. A pin without a matching
        ' controls entry is reported as a Fader.
        For i As Integer = 4 To Me.outputs.Count - 2
            If Me.controls.Count > i - 4 Then
                outCode.Add(New Tuple(Of String, EffectUI.uiType)(Me.outputs(i).Name, Me.controls(i - 4).type))
            Else
                outCode.Add(New Tuple(Of String, EffectUI.uiType)(Me.outputs(i).Name, EffectUI.uiType.Fader))
            End If
        Next

        Return outCode
    End Function

    Public Sub setValues(totalFixtures As Integer, currentFixture As Integer, stepProgress As Double, phase As Double, controlVals As List(Of Double))
        Me.TotalFixtures = totalFixtures
        Me.CurrentFixture = currentFixture
        Me.StepProgress = stepProgress
        Me.Phase = phase

        ' On a size mismatch, the list is only resized: existing entries are kept and the rest
        ' padded with Nothing, and the incoming values are not applied on this call. Values are
        ' applied from the next call onward, once the counts agree.
        If Not Me.controls.Count = controlVals.Count Then
            Dim newCtls As New List(Of effectContainer.EffectInput)
            For i As Integer = 0 To controlVals.Count - 1
                If i < Me.controls.Count Then
                    newCtls.Add(Me.controls(i))
                Else
                    newCtls.Add(Nothing)
                End If
            Next

            Me.controls = newCtls
        Else
            For i As Integer = 0 To controlVals.Count - 1
                Dim ctlVal As effectContainer.EffectInput = Me.controls(i)
                ctlVal.value = controlVals(i)
                Me.controls(i) = ctlVal
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds controls purely from the saved types in order; the saved names are not used here.
    ''' </summary>
    Public Overrides Sub setState(state As List(Of container.nameValuePair))
        Me.controls.Clear()

        For Each p As container.nameValuePair In state
            Dim newCtl As New effectContainer.EffectInput
            newCtl.type = CType(p.value, EffectUI.uiType)
            Me.controls.Add(newCtl)
        Next
    End Sub

    Public Overrides Function getState() As List(Of container.nameValuePair)
        Dim out As New List(Of container.nameValuePair)

        For i As Integer = 0 To Me.controls.Count - 1
            Dim p As container.nameValuePair
            ' Each control's name comes from its pin at i + 4, and its type is stored as the
            ' enum's integer so setState can cast it back.
            p.name = Me.outputs(i + 4).Name
            p.value = CInt(Me.controls(i).type).ToString()
            out.Add(p)
        Next

        Return out
    End Function
End Class
