''' <summary>
''' Holds one keyframe of an effect: its time, its UI control values, and its on-screen bounds and
''' selection state. Clone gives the copy its own list.
''' </summary>
Public Class effectKeyframe
    Public keyTime As Double
    Public controls As List(Of EffectUI.uiElement)
    Public bounds As Rectangle
    Public selected As Boolean
    Public drag As Boolean
    Public id As Guid = Guid.NewGuid

    Public Function Clone() As effectKeyframe
        Dim newKF As New effectKeyframe
        newKF.bounds = Me.bounds
        newKF.drag = Me.drag
        newKF.keyTime = Me.keyTime
        newKF.selected = Me.selected
        ' The copy keeps the same Guid, so the original and the clone match by id.
        newKF.id = Me.id

        ' The list is new, but it holds the same uiElement objects, so changing a control affects
        ' both keyframes.
        newKF.controls = New List(Of EffectUI.uiElement)
        For o As Integer = 0 To controls.Count - 1
            newKF.controls.Add(Me.controls(o))
        Next

        Return newKF
    End Function
End Class
