''' <summary>
''' Builds one value control per element of an effect description list, arranges them, and keeps the
''' list's values in step with them. setList rebuilds the controls when names or types differ and
''' otherwise only pushes new values silently, then calls layout. Changes from any child are written
''' back into objectList by index and re-raised as ValueChanged, and commits are re-raised as
''' ValueSet. objectList and controls stay index-aligned, which layout and onValueChange depend on.
''' </summary>
Public Class uiEffectControls
    Inherits uiControl

    Private buttonDown As Boolean

    Public buttonUpResource As String
    Public buttonDownResource As String

    Public bgColor As Color = Color.Gray

    Public itemHeight As Integer = 25

    ''' <summary>
    ''' Element i describes controls(i).
    ''' </summary>
    Public objectList As New List(Of EffectUI.uiElement)
    Public controls As New List(Of uiDoubleValueControl)


    Public minimumButtonWidth As Integer = 100

    Public Event ListChanged()
    Public Event ValueSet(sender As Object, e As EventArgs)
    Public Event ValueChanged(sender As Object, value As Double)

    Public buttonContextMenu As ContextMenuStrip


    ''' <summary>
    ''' Index of the control whose value changed last. It is not updated when a value is applied.
    ''' </summary>
    Public lastUsedControl As Integer = 0

    Public Sub New(ByVal owner As container)
        MyBase.New(owner)
    End Sub

    Public Sub setList(ByVal objectList As List(Of EffectUI.uiElement))
        ' The same names and types in the same order keep the existing controls. A list that
        ' differs only in values just updates them.
        If Not isEqual(Me.objectList, objectList) Then
            Me.objectList.Clear()
            For Each obj In objectList
                Me.objectList.Add(obj)
            Next

            SyncLock Me.objectList
                ' Old controls are unhooked and removed from uiControls before the list is
                ' cleared, so they no longer report changes here.
                For Each control In controls
                    RemoveHandler control.ValueChanged, AddressOf onValueChange
                    RemoveHandler control.ValueApplied, AddressOf onValueApplied
                    uiControls.Remove(control)
                Next
                controls.Clear()


                For Each obj In objectList
                    Dim control As uiDoubleValueControl
                    Select Case obj.type
                        Case EffectUI.uiType.Fader
                            control = New uiFader(Parent)
                        Case EffectUI.uiType.Switch
                            control = New uiDoubleToggle(Parent)
                        Case EffectUI.uiType.Tempo
                            control = New uiTempo(Parent)
                        ' Any other element type falls back to a fader.
                        Case Else
                            control = New uiFader(Parent)
                    End Select

                    AddHandler control.ValueChanged, AddressOf onValueChange
                    AddHandler control.ValueApplied, AddressOf onValueApplied
                    controls.Add(control)
                    uiControls.Add(control)
                Next
            End SyncLock
        Else
            For i = 0 To objectList.Count - 1
                Me.objectList(i) = objectList(i)
                ' Silent, so a refresh from outside does not pass back through onValueChange and
                ' re-raise ValueChanged.
                controls(i).setValueSilently(Me.objectList(i).Value)
            Next
        End If

        layout()
        RaiseEvent ListChanged()

    End Sub
    
    Private Function isEqual(ByVal lstA As List(Of EffectUI.uiElement), ByVal lstB As List(Of EffectUI.uiElement)) As Boolean
        If lstA Is Nothing And lstB Is Nothing Then
            Return True
        ElseIf Not lstA Is Nothing And lstB Is Nothing Then
            Return False
        ElseIf Not lstB Is Nothing And lstA Is Nothing Then
            Return False
        End If

        ' Values are not compared, so a change of value alone never rebuilds controls.
        If lstA.Count <> lstB.Count Then
            Return False
        Else
            For i = 0 To lstA.Count - 1
                Dim item As EffectUI.uiElement = lstA.Item(i)
                If item.Name <> lstB.Item(i).Name Then
                    Return False
                ElseIf lstA.Item(i).type <> lstB.Item(i).type Then
                    Return False
                End If
            Next

            Return True
        End If
    End Function

    Public Sub clear()
        ' Switches to an empty list, which removes every control. Layout then leaves Height as it
        ' was.
        setList(New List(Of EffectUI.uiElement))
    End Sub

    Private Sub layout()
        If controls.Count > 0 Then
            Dim spacing = 3
            Dim nextLoc As New Point(Bounds.X, Bounds.Y + spacing)

            For i = 0 To controls.Count - 1
                nextLoc.X = nextLoc.X + spacing      ' margin
                controls(i).Name = objectList(i).Name
                controls(i).setValueSilently(objectList(i).Value)

                Dim indentationWidth As Integer = 0

                ' Toggles take 80% of the width and get a 10% indent when they start a new row.
                ' Other controls take the full width minus both margins.
                If TypeOf controls(i) Is uiDoubleToggle Then
                    controls(i).Width = Bounds.Width * 0.8
                    indentationWidth = Bounds.Width * 0.1
                Else
                    controls(i).Width = Bounds.Width - spacing * 2
                End If

                controls(i).Height = itemHeight

                ' Wraps when the control would pass the right edge. With X 0 and Width 200, a
                ' fader at X 3 is 194 wide and fits. The next item then starts at 200, so a
                ' 160-wide toggle wraps to (23, 31). A toggle that comes first in the list stays
                ' at X 3 without an indent.
                If controls(i).Bounds.Width + nextLoc.X > Bounds.Right Then
                    nextLoc = New Point(Bounds.X + spacing + indentationWidth, nextLoc.Y + controls(i).Bounds.Height + spacing)
                End If

                controls(i).Location = nextLoc
                nextLoc.X = nextLoc.X + controls(i).Bounds.Width

                controls(i).Control_Resize(Me, New EventArgs)
            Next

            ' Resizes this control so it ends one spacing below the last child.
            Height = controls(controls.Count - 1).Bounds.Bottom - Bounds.Y + spacing
        End If
    End Sub

    Private Sub onValueChange(ByVal sender As Object, ByVal value As Double)
        For i = 0 To controls.Count - 1
            ' A linear search by reference finds the sender's index.
            If controls(i) Is sender Then
                Dim myElement = objectList(i)
                myElement.Value = value
                lastUsedControl = i
                objectList(i) = myElement
                RaiseEvent ValueChanged(sender, value)
            Else
                Dim myElement = objectList(i)
                objectList(i) = myElement
            End If
        Next
    End Sub

    Private Sub onValueApplied(ByVal Sender As Object, ByVal val As Double)
        ' Listeners get neither the value nor the source, but they can read objectList and
        ' lastUsedControl.
        RaiseEvent ValueSet(Me, New EventArgs)
    End Sub

    Public Overrides Sub draw(gr As System.Drawing.Graphics)
        MyBase.draw(gr)

    End Sub

    Public Sub uiEffectControls_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resized
        layout()
    End Sub
End Class
