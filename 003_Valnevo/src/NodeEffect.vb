''' <summary>
''' Computes fixture output by running a node graph once per step. Each run feeds the input node the
''' control values, step index and cycle time, and stores the output node's values for one or more
''' fixtures. The constructor builds EffectInterface from the input node's declared controls.
''' process splits fixtures into steps by aggregation: Cluster gives each step aggregationValue
''' consecutive fixtures, Group spreads them across aggregationValue steps, and a debugging session
''' narrows the run to one step. The settings node's rate goes back to processEffect as the time
''' step.
''' </summary>
Public Class NodeEffect
    Inherits Effect
    Public audioIn As AudioInput

    Public nodes As Valnevo.EffectNodeContainer

    Public Sub New(g As List(Of Guid), parents As List(Of Guid), path As String, ByVal nodes As EffectNodeContainer, ByVal name As String, audioLineIn As AudioInput, ByVal model As ShowData, ByVal idVal As System.Guid)
        MyBase.New(g, parents, path, name, model, idVal)
        Me.audioIn = audioLineIn
        Me.nodes = nodes
        Me.loadEffectNodeInterface()
        Me.nodes.getValues()
    End Sub

    ''' <summary>
    ''' Replaces all controls with the input node's declared names and types, each starting at 0;
    ''' without an input node the controls stay as they were.
    ''' </summary>
    Public Sub loadEffectNodeInterface()
        If Not IsNothing(Me.nodes.effectInputNode) Then
            Dim elements As List(Of Tuple(Of String, EffectUI.uiType)) = Me.nodes.effectInputNode.getControls
            EffectInterface.controls.Clear()
            For i = 0 To elements.Count - 1
                EffectInterface.addControl(elements(i).Item1, elements(i).Item2, 0)
            Next
        End If
    End Sub

    Protected Overrides Function process() As Double
        Dim rate As Double
        Dim start As Integer = 0
        Dim [end] As Integer = fixtureCount - 1
        If Me.aggregationType = AggregationTypes.Cluster Then
            ' Step count is fixtures per cluster, rounded up: 10 fixtures in clusters of 3 give 4
            ' steps, the last covering 1 fixture.
            [end] = CInt(Math.Ceiling(fixtureCount / Me.aggregationValue))
        Else
            [end] = Me.aggregationValue
        End If
        Dim typeList As New List(Of Integer)
        ' Stays the full step count even when debugging narrows start and end, so the input node
        ' still sees the real total.
        Dim stepCount As Integer = [end]

        If Not IsNothing(Me.nodes) Then
            If Me.nodes.DebugEngine.isDebugging Then
                ' Only the step at StepIndex runs, so fixtureData holds just that step's fixtures
                ' and, unless they cover every fixture, getResult returns empty sets.
                start = Me.nodes.DebugEngine.StepIndex
                [end] = Me.nodes.DebugEngine.StepIndex + 1
            End If
        End If

        Dim fixtureIndex As Integer = 0
        Dim groupVals As New List(Of Integer)

        'Calculate the number of fixtures in each group if we are using grouped aggregation
        If Me.aggregationType = AggregationTypes.Group And Me.aggregationValue > 0 Then
            Dim numGroups As Integer = Me.aggregationValue
            Dim remainingFixtures As Integer = fixtureCount Mod numGroups
            Dim groupFixtures As Integer = CInt(Math.Floor(fixtureCount / numGroups))
            For j = 0 To numGroups - 1
                groupVals.Add(groupFixtures) 'fill the array to be the groupFixtures value
            Next
            ' With no remainder this divides by zero into Infinity, but the loop below then runs
            ' zero times.
            Dim groupSpacing As Double = numGroups / remainingFixtures
            Dim runningSum As Double = groupSpacing * 0.5
            Dim candidateNumber As Double = -0.5 + runningSum
            For j = 0 To remainingFixtures - 1
                Dim offset As Double = 0
                ' CInt rounds halves to even, so exact .5 positions are nudged up in the first
                ' half of the remainder and down in the second, keeping the spread symmetric: 0.5
                ' becomes index 1 and 2.5 index 2.
                If (candidateNumber Mod 1) > 0 And (candidateNumber Mod 0.5) = 0 Then
                    If (j + 1) > (remainingFixtures * 0.5) Then
                        offset = -0.001
                    Else
                        offset = 0.001
                    End If
                End If
                groupVals(CInt(candidateNumber + offset)) += 1
                candidateNumber += groupSpacing
            Next
        End If

        ' currentFixture holds the step index here, not a fixture index.
        For i As Integer = start To [end] - 1 'this will run once for each effect step
            currentFixture = i

            If Not IsNothing(Me.nodes.effectInputNode) Then
                Dim fvals As New List(Of Double)
                fvals.Clear()
                For j = 0 To Me.EffectInterface.controls.Count - 1
                    fvals.Add(Me.EffectInterface.controls(j).Value)
                Next

                Dim fprop As Double = 0
                ' Step index as a 0-to-1 proportion of stepCount - 1; a single step gives 0.
                If stepCount > 1 Then
                    fprop = currentFixture / (stepCount - 1)
                End If

                ' Control values go in EffectInterface order, and the fourth argument is cycle
                ' progress from 0 to 1.
                Me.nodes.effectInputNode.setValues(stepCount, currentFixture, fprop, Me.currentTime / Me.duration, fvals)
            End If

            Me.nodes.Execute()

            ' Each step overwrites rate, so the last step's value is returned; without a settings
            ' node it stays 0 and currentTime does not advance.
            If Not IsNothing(Me.nodes.settingsNode) Then rate = Me.nodes.settingsNode.getRate

            Dim result() As EffectOutputNode.NodeValueOutput = Me.nodes.getValues

            typeList.Clear()
            For j = 0 To result.Length - 1
                ' Output names map to attribute type indices through AttributeRegistry, and the
                ' same list orders the values assigned below.
                typeList.Add(AttributeRegistry.getIndex(result(j).name))
            Next

            Dim fixtureAttributes As New effectAttributes(typeList)

            For j = 0 To result.Length - 1
                fixtureAttributes.getAttribute(typeList(j)).value = result(j).value
            Next

            ' The step's result is added for aggregationValue fixtures in Cluster mode or
            ' groupVals(i) in Group mode, stopping at fixtureCount entries so a short last cluster
            ' is not overfilled.
            If Me.aggregationType = AggregationTypes.Cluster Then
                For j = 0 To Me.aggregationValue - 1
                    If fixtureIndex < fixtureCount Then
                        fixtureData.Add(fixtureAttributes)
                        fixtureIndex += 1
                    End If
                Next
            Else
                For j = 0 To groupVals(i) - 1
                    If fixtureIndex < fixtureCount Then
                        fixtureData.Add(fixtureAttributes)
                        fixtureIndex += 1
                    End If
                Next
            End If

            'reset the execution state so that the stateful nodes reset
            Me.nodes.reset()
        Next

        Return rate
    End Function

End Class
