''' <summary>
''' The step-effect editor. A step keeps the programmer's values on the fixtures at the time it is
''' added or updated, with a length and a fade; the steps play in the chosen mode. workingEffect is
''' the effect to apply, made at once: while the editor is open it holds the selected step, and
''' once it is closed it plays the steps. OK saves the effect to its path.
''' </summary>
Public Class stepEffectDialog
    Public workingEffect As Effect

    ''' <summary>
    ''' From the data folder, e.g. "effects\Chase.xml".
    ''' </summary>
    Private effectPath As String
    Private groups As Group
    Private showManager As ShowData
    Private core As StepEffectCore

    Public Sub New(ByVal path As String, ByVal groups As Group, ByVal sm As ShowData, ByVal core As StepEffectCore)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        effectPath = path
        Me.groups = groups
        showManager = sm
        If IsNothing(core) Then core = New StepEffectCore
        Me.core = core
        core.EditMode = True

        ' The effect covers every fixture under groups; a step has values for the fixtures it was
        ' recorded on. Its path is kept from the effects folder, as effectContainer.addEffect does.
        Dim fixtures As New List(Of Group)
        groups.getBottomMostChildren(fixtures)
        Dim ids As New List(Of Guid)
        For Each g As Group In fixtures
            ids.Add(g.getID)
        Next
        workingEffect = New StepEffect(ids, New List(Of Guid) From {groups.getID}, path.Substring("effects\".Length), core, getFilenameFromPath(path, False), sm, Guid.NewGuid)
        workingEffect.enabled = True
        Me.Text = "Step Effect - " & workingEffect.Name

        For Each m As String In [Enum].GetNames(GetType(StepEffectCore.stepModes))
            cmbMode.Items.Add(m)
        Next
        cmbMode.SelectedIndex = core.mode
        stepList.setStepEffect(core)
        showStep(0)
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        core.save(effectPath)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub stepEffectDialog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' From here on the applied effect plays its steps.
        core.EditMode = False
    End Sub

    ''' <summary>
    ''' The programmer's values as a step keeps them: the overridden attributes of each fixture
    ''' that has any.
    ''' </summary>
    Private Function recordStep() As List(Of GroupData)
        Dim fixtures As New List(Of Group)
        groups.getBottomMostChildren(fixtures)
        Dim lst As New List(Of GroupData)
        For Each g As Group In fixtures
            Dim overrideData As AttributeList = g.getOverrideData
            Dim values As New GroupData(New List(Of Integer), True)
            values.groupID = g.getID
            For i As Integer = 0 To overrideData.getAttributeCount - 1
                Dim a As AttributeData = overrideData.getAttributeByIndex(i)
                If a.overrideEnabled Then
                    values.attributes.addAttribute(a.type)
                    values.attributes.getAttribute(a.type).setValue(a.value, 0)
                    values.attributes.getAttribute(a.type).overrideEnabled = True
                End If
            Next
            If values.attributes.getAttributeCount > 0 Then lst.Add(values)
        Next
        Return lst
    End Function

    Private Sub refreshSteps()
        stepList.RefreshList()
        showStep(stepList.selectedIndex)
    End Sub

    ''' <summary>
    ''' In edit mode the effect holds the step that setInputValues last found; the middle of this
    ''' one is asked for.
    ''' </summary>
    Private Sub showStep(ByVal index As Integer)
        Dim total As Double = core.getDuration()
        If index < core.steps.Count And total > 0 Then
            core.setInputValues((core.getDuration(index) - core.steps(index).length / 2) / total, 1)
        End If
    End Sub

    Private Sub btnAddStep_Click(sender As Object, e As EventArgs) Handles btnAddStep.Click
        ' A new step lasts a second and does not fade; double-clicking it changes that.
        core.addStep(recordStep(), 1, 0, 0, "Step " & (core.masterSteps.Count + 1))
        stepList.selectedIndex = core.masterSteps.Count - 1
        refreshSteps()
    End Sub

    Private Sub btnUpdateStep_Click(sender As Object, e As EventArgs) Handles btnUpdateStep.Click
        If stepList.selectedIndex < core.masterSteps.Count Then
            core.masterSteps(stepList.selectedIndex).groups = recordStep()
            showStep(stepList.selectedIndex)
        End If
    End Sub

    Private Sub btnRemoveStep_Click(sender As Object, e As EventArgs) Handles btnRemoveStep.Click
        core.removeStep(stepList.selectedIndex)
        If stepList.selectedIndex >= core.masterSteps.Count And stepList.selectedIndex > 0 Then stepList.selectedIndex -= 1
        refreshSteps()
    End Sub

    Private Sub cmbMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbMode.SelectedIndexChanged
        core.mode = cmbMode.SelectedIndex
    End Sub

    Private Sub stepList_changeSelection(ByVal index As Integer) Handles stepList.changeSelection
        showStep(index)
    End Sub

    Private Sub stepList_doubleClickStep(ByVal index As Integer) Handles stepList.doubleClickStep
        If index < core.masterSteps.Count Then
            Dim stp As effectStep = core.masterSteps(index)
            Dim d As New StepSettingsDialog(stp.name, stp.length, stp.fadeOut)
            If d.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                stp.name = d.stepName
                stp.length = d.length
                stp.fadeOut = d.fadeOut
                core.updateDuration()
                refreshSteps()
            End If
        End If
    End Sub

End Class
