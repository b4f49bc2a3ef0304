''' <summary>
''' Wraps a StepEffectCore that supplies ready-made attributes for each fixture id. It adds Rate and
''' Influence controls, pushes progress and influence into the core once per process call, and
''' copies the core's values for each id in Groups into fixtureData.
''' </summary>
Public Class StepEffect
    Inherits Effect

    Private steps As StepEffectCore

    Public Sub New(g As List(Of System.Guid), parents As List(Of System.Guid), path As String, steps As StepEffectCore, name As String, ByVal model As ShowData, ByVal idVal As System.Guid)
        MyBase.New(g, parents, path, name, model, idVal)
        Me.steps = steps

        ' Order matters: process reads Rate at index 0 and Influence at index 1, and setTime
        ' scales the influence control by fade.
        Me.EffectInterface.addControl("Rate", EffectUI.uiType.Tempo, 0.5)
        Me.EffectInterface.addControl("Influence", EffectUI.uiType.Fader, 1)
    End Sub

    Protected Overrides Function process() As Double
        Dim rate As Double
        For i = 0 To Me.fixtureCount - 1
            Me.currentFixture = i
            ' duration is refreshed from the core on every call, so changes in the core take
            ' effect on the next tick.
            Me.duration = 60 * Me.steps.getDuration

            ' Pushed only outside edit mode and only for the first fixture, since the inputs are
            ' the same for every fixture.
            If steps.EditMode = False And i = 0 Then
                Me.steps.setInputValues(Me.progress, EffectInterface.controls(1).Value, False)
            End If

            ' The default Rate of 0.5 gives a step of 2 before BPM scaling.
            rate = EffectInterface.controls(0).Value * 4

            Dim newAtt As effectAttributes = Me.steps.getValues(Me.Groups(i))
            If Not IsNothing(newAtt) Then
                Dim attributes As New effectAttributes(newAtt.getTypeList)
                Dim tempTypeList As List(Of Integer) = newAtt.getTypeList()
                If Not IsNothing(newAtt) Then
                    For j = 0 To attributes.getAttributeCount - 1
                        attributes.getAttributeByIndex(j).value = newAtt.getAttributeByIndex(j).value
                        attributes.getAttributeByIndex(j).blendingMode = newAtt.getAttributeByIndex(j).blendingMode
                    Next
                End If
                Me.fixtureData.Add(attributes)
            Else
                ' A missing result still adds an empty entry, so indices keep matching Groups.
                Dim tempAttributes As New effectAttributes(New List(Of Integer))
                Me.fixtureData.Add(tempAttributes)
            End If
        Next
        Return rate
    End Function
End Class
