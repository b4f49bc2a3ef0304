''' <summary>
''' Builds one value control per effect parameter and keeps those controls in step with a list of
''' parameter descriptions. setList compares the incoming list with the current one by name and
''' type. If they match, it only pushes the new values into the existing controls. Otherwise it
''' rebuilds the controls, choosing a control class from each element's type. ControlLayout stacks
''' the controls and resizes this control to fit them. Edits in a child control are written back
''' into objectList and raised again as ValueChanged, and applied values are raised as ValueSet.
''' </summary>
Public Class EffectsControl
    Inherits BaseControl

    Private buttonDown As Boolean
    Public buttonUpResource As String
    Public buttonDownResource As String

    Public bgColor As Color = Color.Gray

    Public itemHeight As Integer = 25
    ''' <summary>
    ''' A private list whose elements setList copies in, rather than keeping the caller's list.
    ''' onValueChange writes edited values back into it.
    ''' </summary>
    Public objectList As New List(Of EffectUI.uiElement)
    Public controls As New List(Of DoubleValueControl)
    Public minimumButtonWidth As Integer = 100

    Public Event ListChanged()

    Public Event ValueChanged(ByVal sender As Object, ByVal value As Double)
    Public Event ValueSet(ByVal sender As Object, ByVal e As EventArgs)

    Public buttonContextMenu As ContextMenuStrip

    Sub New(ByVal owner As Container, ByVal path As BindingPath)
        MyBase.New(owner, path)
    End Sub

    Public Sub setList(objectList As List(Of EffectUI.uiElement))
        ' Same names and types in the same order means the existing controls can be reused. Only
        ' values are refreshed in the Else branch, and no control is recreated.
        If Not isEqual(Me.objectList, objectList) Then

            Me.objectList.Clear()
            For Each o As EffectUI.uiElement In objectList
                Me.objectList.Add(o)
            Next


            ' The old controls are unhooked and removed and the new ones are built while holding a
            ' lock on objectList.
            SyncLock Me.objectList
                For Each c In controls
                    RemoveHandler c.ValueChanged, AddressOf onValueChange
                    RemoveHandler c.ValueApplied, AddressOf onValueApplied
                    uiControls.Remove(c)
                Next

                controls.Clear()
                Dim i As Integer = 0


                For Each o As EffectUI.uiElement In objectList
                    i += 1

                    Dim path As BindingPath = Me.BindingPath.Append("Effect Parameter " & i)
                    Dim newControl As DoubleValueControl
                    ' An unknown type falls back to a fader, so every element gets a control and
                    ' index i in controls still matches index i in objectList.
                    Select Case o.type
                        Case EffectUI.uiType.Fader
                            newControl = New FaderControl(Parent, path)
                        Case EffectUI.uiType.Switch
                            newControl = New DoubleToggleControl(Parent, path)
                        Case EffectUI.uiType.Tempo
                            newControl = New TempoControl(Parent, path)
                        Case EffectUI.uiType.Color
                            newControl = New DoubleColorControl(Parent, path)
                        Case Else
                            newControl = New FaderControl(Parent, path)
                    End Select

                    AddHandler newControl.ValueChanged, AddressOf onValueChange
                    AddHandler newControl.ValueApplied, AddressOf onValueApplied
                    newControl.Height = itemHeight
                    controls.Add(newControl)
                    uiControls.Add(newControl)

                Next


            End SyncLock

        Else
            ' Values go in through setValueSilently, which leaves the children's own change events
            ' unraised, so an incoming update is not reported back out as an edit.
            For i = 0 To objectList.Count - 1
                Me.objectList(i) = objectList(i)
                controls(i).setValueSilently(Me.objectList(i).Value)
            Next
        End If
        Layout()
        RaiseEvent ListChanged()
    End Sub

    ''' <summary>
    ''' Two Nothing lists count as equal, and one Nothing list does not equal anything else. Values
    ''' are ignored, so lists that differ only in parameter values compare equal.
    ''' </summary>
    Private Function isEqual(ByVal lstA As List(Of EffectUI.uiElement), ByVal lstB As List(Of EffectUI.uiElement)) As Boolean
        If lstA Is Nothing And lstB Is Nothing Then Return True
        If lstA IsNot Nothing And lstB Is Nothing Then Return False
        If lstB IsNot Nothing And lstA Is Nothing Then Return False
        If lstA.Count <> lstB.Count Then Return False

        For i = 0 To lstA.Count - 1
            If lstA(i).Name <> lstB(i).Name Then
                Return False
            End If
            If lstA(i).type <> lstB(i).type Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Passing an empty list removes every control when any exist. ControlLayout then skips its
    ''' body, so Height keeps its previous value.
    ''' </summary>
    Public Sub clear()
        setList(New List(Of EffectUI.uiElement)())
    End Sub

    Public Overrides Sub ControlLayout()
        If controls.Count > 0 Then
            Dim padding As Integer = 3
            Dim CurrentRegion As New Point(Bounds.X, Bounds.Y + padding)
            For i = 0 To controls.Count - 1
                CurrentRegion.X = CurrentRegion.X + padding
                controls(i).Name = objectList(i).Name
                ' Each layout copies names and values from objectList into the controls, so the
                ' list stays the source of what is shown.
                controls(i).setValueSilently(objectList(i).Value)
                Dim leftOffset As Integer = 0
                ' Toggles are 80% of the width. The 10% left offset is used only when a control
                ' starts a new row.
                If TypeOf controls(i) Is DoubleToggleControl Then
                    controls(i).Width = Bounds.Width * 0.8
                    leftOffset = Bounds.Width * 0.1
                Else
                    controls(i).Width = Bounds.Width - padding * 2
                End If
                ' Full-width controls fill a row, so each later control wraps. With width 200, a
                ' fader is 194 wide at X+3, and a following toggle at X+200 plus 160 overflows and
                ' moves to the next row at X+3+20.
                If controls(i).Bounds.Width + CurrentRegion.X > Bounds.Right Then
                    CurrentRegion = New Point(Bounds.X + padding + leftOffset, CurrentRegion.Y + controls(i).Bounds.Height + padding)
                End If
                controls(i).Location = CurrentRegion
                CurrentRegion.X = CurrentRegion.X + controls(i).Bounds.Width
                ' Called after size and position are set, so each child can lay out its own
                ' content at the new size.
                controls(i).Control_Resize(Me, New EventArgs)
            Next
            Height = controls(controls.Count - 1).Bounds.Bottom - Bounds.Y + padding
        End If
    End Sub

    ''' <summary>
    ''' Index of the control most recently edited by the user. setList does not reset it.
    ''' </summary>
    Public lastUsedControl As Integer = 0

    Private Sub onValueChange(ByVal sender As Object, ByVal value As Double)
        For i = 0 To controls.Count - 1
            If controls(i) Is sender Then
                Dim element As EffectUI.uiElement = objectList(i)
                ' The element is changed in a local variable and stored back at index i, so the
                ' list holds the new value before ValueChanged is raised.
                element.Value = value
                lastUsedControl = i
                objectList(i) = element

                ' The child control, not this container, is passed as sender.
                RaiseEvent ValueChanged(sender, value)
            Else
                Dim element As EffectUI.uiElement = objectList(i)
                objectList(i) = element
            End If
        Next
    End Sub


    Private Sub onValueApplied(ByVal Sender As Object, val As Double)
        ' The applied value is dropped, and listeners get this container as sender.
        RaiseEvent ValueSet(Me, New EventArgs)
    End Sub

    Public Overrides Sub draw(gr As Graphics)
        MyBase.draw(gr)

    End Sub

    Public Sub uiEffectControls_Resize(sender As Object, e As EventArgs) Handles MyBase.Resized
        Layout()
    End Sub

End Class
