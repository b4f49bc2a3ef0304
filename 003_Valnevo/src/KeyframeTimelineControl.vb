''' <summary>
''' Shows effect keyframes as markers on a horizontal time strip, with a playhead line, fade-in and
''' fade-out bands and a dark band along the top. SetKeyframes matches the stored copies in
''' KeyframeObjects against an incoming list. It then either rebuilds the KeyframeControl children
''' or only refreshes key times. ControlLayout places each marker by its time as a fraction of
''' Duration. Presses, drags and double-clicks on the strip or its markers change the selection,
''' move Time or move a marker, reported through TimeChanged, KeyframeMoved and KeyframeDeleted.
''' Duration must be above zero before markers are created or placed, or the playhead drawn.
''' </summary>
Public Class KeyframeTimelineControl : Inherits BaseControl

    ''' <summary>
    ''' Holds clones of keys added through SetKeyframes, while each control in Keyframes wraps the
    ''' incoming object itself, so the two lists hold different instances that share ids.
    ''' </summary>
    Public KeyframeObjects As New List(Of effectKeyframe)
    Public Keyframes As New List(Of KeyframeControl)
    Private _timelineDuration As Double
    Private _time As Double
    Public Property Duration As Double
        Get
            Return _timelineDuration
        End Get
        Set(value As Double)
            _timelineDuration = value
        End Set
    End Property

    Public Property Time As Double
        Get
            Return _time
        End Get
        Set(value As Double)
            ' The event fires on every assignment, even when the value is unchanged;
            ' SetTimeSilently moves the playhead without it.
            _time = value
            RaiseEvent TimeChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Same units as Duration; draw turns each into a dark band measured in from the left or right
    ''' edge.
    ''' </summary>
    Public FadeIn As Double
    Public FadeOut As Double

    Private viewPosition As Integer = 0
    Private viewScale As Double = 1

    Event TimeChanged(sender As Object, e As EventArgs)
    Event KeyframeMoved(sender As Object, e As EventArgs)
    Event KeyframeDeleted(sender As Object, e As EventArgs)
    Public SelectedKeyframe As effectKeyframe
    ''' <summary>
    ''' Share of the height given to the top band, with markers below it; a height of 50 gives a 10
    ''' pixel band and 40 pixel markers.
    ''' </summary>
    Private topMarginFactor As Double = 0.2
    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)
    End Sub

    ''' <summary>
    ''' Does nothing for Nothing. Keys whose ids are gone are dropped from KeyframeObjects and keys
    ''' with new ids are cloned in, then the marker controls are rebuilt from newKeyframes. When ids
    ''' and order already match, only key times are copied across.
    ''' </summary>
    Public Sub SetKeyframes(newKeyframes As List(Of effectKeyframe))
        If IsNothing(newKeyframes) = True Then
            Exit Sub
        End If
        ' Rebuilds when ids or their order differ, or when the control count disagrees with the
        ' stored keys.
        If isEqual(newKeyframes, KeyframeObjects) = False Or Keyframes.Count <> KeyframeObjects.Count Then
            ' Walks backwards so RemoveAt does not shift entries not yet visited.
            For i = KeyframeObjects.Count - 1 To 0 Step -1
                Dim k As effectKeyframe = KeyframeObjects(i)
                Dim inUpdate As Boolean = False
                For Each nk As effectKeyframe In newKeyframes
                    If k.id = nk.id Then
                        inUpdate = True
                        Exit For
                    End If
                Next

                If inUpdate = False Then
                    KeyframeObjects.RemoveAt(i)
                End If
            Next

            Dim selectedID As Guid
            ' Each new id is selected in turn, so with several new keys the last one wins; stored
            ' A, B and incoming B, C drop A, clone C in and select C.
            For Each inKey As effectKeyframe In newKeyframes
                Dim alreadyExists As Boolean = False
                For Each baseKey As effectKeyframe In KeyframeObjects
                    If baseKey.id = inKey.id Then
                        alreadyExists = True
                        Exit For
                    End If
                Next
                If alreadyExists = False Then
                    selectedID = inKey.id
                    SelectedKeyframe = inKey
                    KeyframeObjects.Add(inKey.Clone)
                End If
            Next

            ' Handlers are detached before the old controls are discarded, so those controls no
            ' longer call into this timeline.
            For Each key As KeyframeControl In Keyframes
                RemoveHandler key.toggled, AddressOf keySelected
                RemoveHandler key.MouseDoubleClick, AddressOf doubleClicked
                RemoveHandler key.MouseDown, AddressOf uiKeyframeTimeline_MouseDown
                RemoveHandler key.Delete, AddressOf deleteKey
                RemoveHandler key.SelectKeyTime, AddressOf selectKeyTime
                uiControls.Remove(key)
            Next

            Keyframes.Clear()

            ' With Duration at zero no controls are made, so Keyframes stays empty and the count
            ' check forces a rebuild on a later call.
            If Duration > 0 Then
                Dim index As Integer = 0
                For Each keyframe As effectKeyframe In newKeyframes
                    index += 1
                    ' Binding paths are numbered from 1 in incoming order, giving "Keyframe 1",
                    ' "Keyframe 2" and so on.
                    Dim uiKeyframe As New KeyframeControl(Parent, keyframe, BindingPath.Append("Keyframe " & index))
                    Keyframes.Add(uiKeyframe)
                    AddHandler uiKeyframe.toggled, AddressOf keySelected
                    AddHandler uiKeyframe.MouseDoubleClick, AddressOf doubleClicked
                    ' A press on a marker reaches the strip's MouseDown handler, which starts
                    ' dragging that marker.
                    AddHandler uiKeyframe.MouseDown, AddressOf uiKeyframeTimeline_MouseDown
                    AddHandler uiKeyframe.Delete, AddressOf deleteKey
                    AddHandler uiKeyframe.SelectKeyTime, AddressOf selectKeyTime
                    uiControls.Add(uiKeyframe)

                    If keyframe.id = selectedID Then
                        SelectedKeyframe = keyframe
                    End If
                    ' Matches by id, since SelectedKeyframe may be an incoming object or one
                    ' chosen earlier.
                    If Not SelectedKeyframe Is Nothing Then
                        If keyframe.id = SelectedKeyframe.id Then
                            uiKeyframe.setValueSilently(True)
                        End If
                    End If
                Next

                Layout()
            End If
        Else
            Dim doLayout As Boolean = False
            For Each keyframe As effectKeyframe In newKeyframes
                Dim layoutChanged As Boolean = updateKeyframe(keyframe)
                If layoutChanged = True Then
                    doLayout = True
                End If
            Next

            If Duration > 0 And doLayout = True Then
                Layout()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True whenever the id is found, even when the time is unchanged. A changed time is
    ''' copied to the stored clone and to the matching control's keyObject, and the clone's controls
    ''' are replaced with the incoming key's elements.
    ''' </summary>
    Private Function updateKeyframe(baseKey As effectKeyframe) As Boolean
        Dim layoutChanged As Boolean = False
        For i = 0 To KeyframeObjects.Count - 1
            If KeyframeObjects(i).id = baseKey.id Then
                layoutChanged = True
                If baseKey.keyTime <> KeyframeObjects(i).keyTime Then
                    KeyframeObjects(i).keyTime = baseKey.keyTime
                    For Each key As KeyframeControl In Keyframes
                        If key.keyObject.id = baseKey.id Then key.keyObject.keyTime = baseKey.keyTime
                    Next
                    KeyframeObjects(i).controls.Clear()
                    For Each ctrl As EffectUI.uiElement In baseKey.controls
                        KeyframeObjects(i).controls.Add(ctrl)
                    Next

                    Exit For
                End If
            End If
        Next
        Return layoutChanged
    End Function

    ''' <summary>
    ''' Compares only ids, position by position; the Nothing checks come before Count so it is never
    ''' read on a missing list.
    ''' </summary>
    Private Function isEqual(lstA As List(Of effectKeyframe), lstB As List(Of effectKeyframe)) As Boolean
        If lstA Is Nothing And lstB Is Nothing Then
            Return True
        End If
        If Not lstA Is Nothing And lstB Is Nothing Then
            Return False
        End If
        If Not lstB Is Nothing And lstA Is Nothing Then
            Return False
        End If

        If lstA.Count <> lstB.Count Then
            Return False
        End If

        For i = 0 To lstA.Count - 1

            If lstA(i).id <> lstB(i).id Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function isLayoutChanged(key As effectKeyframe) As Boolean
        For Each compareKey As effectKeyframe In KeyframeObjects
            If compareKey.id = key.id Then
                If compareKey.keyTime = key.keyTime Then
                    Return False
                Else
                    Return True
                End If
            End If
        Next
        Return True
    End Function

    Public Overrides Sub ControlLayout()
        ' Markers are square; a height of 50 gives 40 pixel markers.
        Dim keySize As Integer = CInt(Bounds.Height * (1 - topMarginFactor))
        If Duration > 0 Then
            For i = 0 To Keyframes.Count - 1
                ' The marker being dragged keeps the position MouseMove gave it with setPosition.
                If IsNothing(draggingKeyframe) = False Then
                    If draggingKeyframe Is Keyframes(i) Then
                        Continue For
                    End If
                End If

                ' Width 400, Duration 10 and keyTime 2.5 give xPos 100, so the 40 pixel marker
                ' starts at X + 80 and is centred on that time.
                Dim xPos As Integer = viewScale * Bounds.Width * (Keyframes(i).keyObject.keyTime / Duration)
                Keyframes(i).Bounds = New Rectangle(
                    X + CInt(xPos - keySize / 2),
                    Y + CInt(Bounds.Height * topMarginFactor),
                    keySize, keySize)

                Keyframes(i).Control_Resize(Me, New System.EventArgs)

                Parent.Invalidate(Bounds)
            Next
        End If

    End Sub


    Public Overrides Sub draw(gr As System.Drawing.Graphics)
        ' Order matters: background first, then the fade bands and top band over it, then the base
        ' drawing, then the playhead on top.
        gr.FillRectangle(uiElements.PanelDim, Bounds)
        gr.FillRectangle(uiElements.ContentDark, New Rectangle(X, Y, timeToPixels(FadeIn), Height))
        ' The fade-out band ends at the right edge and is as wide as FadeOut in pixels.
        gr.FillRectangle(uiElements.ContentDark, New Rectangle(Bounds.Right - timeToPixels(FadeOut), Y, timeToPixels(FadeOut), Height))
        gr.FillRectangle(uiElements.ContentDark, New Rectangle(X, Y, Width, CInt(Height * topMarginFactor)))

        MyBase.draw(gr)
        If Duration > 0 Then
            ' timeToPixels is relative, so X is added to reach the strip's left edge.
            Dim linePos As Integer = X + timeToPixels(Time)
            gr.DrawLine(Pens.White, New Point(linePos, Bounds.Y), New Point(linePos, Bounds.Bottom))
        End If
    End Sub

    ''' <summary>
    ''' Clears every marker, then marks only the sender and makes its key the selection, without
    ''' moving Time.
    ''' </summary>
    Private Sub keySelected(sender As Object, e As System.EventArgs)
        For Each item As KeyframeControl In Keyframes
            item.setValueSilently(False)
        Next
        Dim s As KeyframeControl = CType(sender, KeyframeControl)
        SelectedKeyframe = s.keyObject
        s.setValueSilently(True)
    End Sub

    Private Sub deleteKey(sender As Object, e As System.EventArgs)
        Dim s As KeyframeControl = CType(sender, KeyframeControl)
        deleteKeyframe(s.keyObject.id)
    End Sub

    ''' <summary>
    ''' Removes the first control and the first stored key with this id, clears the selection and
    ''' raises KeyframeDeleted; an unknown id changes nothing.
    ''' </summary>
    Public Sub deleteKeyframe(id As Guid)
        Dim target As KeyframeControl = Nothing
        For Each key As KeyframeControl In Keyframes
            If key.keyObject.id = id Then
                target = key
                Exit For
            End If
        Next

        If Not target Is Nothing Then
            Keyframes.Remove(target)
            uiControls.Remove(target)

            For Each key As effectKeyframe In KeyframeObjects
                If key.id = id Then
                    ' Exit For right after Remove stops the For Each before it steps over the
                    ' changed list, which would throw.
                    KeyframeObjects.Remove(key)
                    Exit For
                End If
            Next

            SelectedKeyframe = Nothing

            ' The removed key itself is passed as the sender.
            RaiseEvent KeyframeDeleted(target.keyObject, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' A double-click does the same as SelectKeyTime.
    ''' </summary>
    Private Sub doubleClicked(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        selectKeyTime(sender, New EventArgs)
    End Sub

    Private Sub selectKeyTime(sender As Object, e As System.EventArgs)
        For Each item As KeyframeControl In Keyframes
            item.setValueSilently(False)
        Next
        Dim s As KeyframeControl = CType(sender, KeyframeControl)
        SelectedKeyframe = s.keyObject
        s.setValueSilently(True)
        ' Unlike keySelected, this also moves the playhead to the key, raising TimeChanged.
        Time = s.keyObject.keyTime
    End Sub

    Private dragging As Boolean = False
    Private draggingKeyframe As KeyframeControl
    Private Sub uiKeyframeTimeline_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Only a left-button drag started by MouseDown counts.
        If e.Button = Windows.Forms.MouseButtons.Left And dragging = True Then
            If draggingKeyframe Is Nothing = False Then
                ' The key's time follows the pointer and the marker is moved directly, since
                ' ControlLayout skips the dragged marker.
                draggingKeyframe.keyObject.keyTime = pixelsToTime(e.Location.X)
                draggingKeyframe.setPosition(e.X)
            Else
                Time = pixelsToTime(e.Location.X)
            End If
            Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Starts a drag on a left press inside the strip, on a marker or on empty space.
    ''' </summary>
    Private Sub uiKeyframeTimeline_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Bounds.Contains(e.Location) And e.Button = Windows.Forms.MouseButtons.Left Then
            dragging = True
            For Each keyframe As KeyframeControl In Keyframes
                ' When markers overlap, the first in list order is taken.
                If keyframe.Bounds.Contains(e.Location) Then
                    draggingKeyframe = keyframe
                    Exit For
                End If
            Next
            ' A press on empty space clears the selection and moves the playhead there.
            If IsNothing(draggingKeyframe) Then
                SelectedKeyframe = Nothing
                For Each keyframe As KeyframeControl In Keyframes
                    keyframe.setValueSilently(False)
                Next
                Time = pixelsToTime(e.Location.X)
            End If
            Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Wired to GlobalMouseUp, so releasing outside the strip still ends the drag; KeyframeMoved is
    ''' raised only for marker drags.
    ''' </summary>
    Private Sub uiKeyframeTimeline_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.GlobalMouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If dragging = True And IsNothing(draggingKeyframe) = False Then
                RaiseEvent KeyframeMoved(draggingKeyframe.keyObject, New EventArgs)
            End If
            dragging = False
            draggingKeyframe = Nothing
        End If
    End Sub

    Public Sub SetTimeSilently(t As Double)
        _time = t
    End Sub

    Private Function timeToPixels(t As Double) As Integer
        ' Result is relative to the strip's left edge. Without a duration above 0 the result is 0,
        ' since t / 0 is infinite or NaN, and CInt of that throws.
        If Duration <= 0 Then Return 0
        Return CInt(viewScale * Bounds.Width * (t / Duration))
    End Function

    Private Function pixelsToTime(pixels As Integer) As Double
        ' Inverse of ControlLayout's mapping without viewScale and not clamped; Left 20, Width
        ' 400, Duration 10 and pixel 120 give 2.5.
        Return (pixels - Bounds.Left) / Me.Bounds.Width * Duration
    End Function

    Private Sub uiKeyframeTimeline_Resized(sender As Object, e As System.EventArgs) Handles Me.Resized
        ' Markers are placed from the current width, so every resize reruns the layout.
        Layout()
    End Sub

End Class
