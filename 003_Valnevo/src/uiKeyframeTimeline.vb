''' <summary>
''' Draws a horizontal strip that places effect keyframes at x positions proportional to keyTime /
''' Duration, shades the fade-in and fade-out spans, and marks the current Time with a vertical
''' line. SetKeyframes keeps KeyframeObjects in step with a caller's list and rebuilds or
''' repositions the child uiKeyframe controls, whose events are routed back to the selection, seek
''' and delete handlers here. The mouse handlers share dragging and draggingKeyframe: MouseDown sets
''' them, MouseMove moves the keyframe or scrubs Time, and GlobalMouseUp raises KeyframeMoved and
''' clears them. Owners learn of changes through TimeChanged, KeyframeMoved and KeyframeDeleted.
''' </summary>
Public Class uiKeyframeTimeline
    Inherits uiControl
    Public KeyframeObjects As New List(Of effectKeyframe)
    Public Keyframes As New List(Of uiKeyframe)

    Private _timelineDuration As Double
    Private _time As Double
    Public FadeIn As Double
    Public FadeOut As Double
    Private viewPosition As Integer = 0
    ''' <summary>
    ''' Multiplies keyTime / Duration in layout and timeToPixels; with 1, a keyTime equal to
    ''' Duration lands at the right edge.
    ''' </summary>
    Private viewScale As Double = 1

    Public Property Duration() As Double
        Get
            Return _timelineDuration
        End Get
        Set(ByVal value As Double)
            _timelineDuration = value
        End Set
    End Property

    Public Property Time() As Double
        Get
            Return _time
        End Get
        Set(ByVal value As Double)
            _time = value
            ' Every assignment raises TimeChanged, even when the value is unchanged;
            ' SetTimeSilently moves the playhead without it.
            RaiseEvent TimeChanged(Me, New EventArgs)
        End Set
    End Property

    Public Event TimeChanged(sender As Object, e As EventArgs)
    Public Event KeyframeMoved(sender As Object, e As EventArgs)
    Public Event KeyframeDeleted(sender As Object, e As EventArgs)

    Public Sub New(owner As container)
        MyBase.New(owner)
    End Sub

    ''' <summary>
    ''' Does nothing for Nothing. A full rebuild runs when the ids differ in count or order, or when
    ''' the uiKeyframe count no longer matches KeyframeObjects, as happens after a call made while
    ''' Duration was 0 left Keyframes empty; otherwise only keyTimes are copied over.
    ''' </summary>
    Public Sub SetKeyframes(keyframeObjects As List(Of effectKeyframe))
        If Not IsNothing(keyframeObjects) Then
            'Update all keyframes in keyframeObjects
            If Not isEqual(keyframeObjects, Me.KeyframeObjects) Or Keyframes.Count <> Me.KeyframeObjects.Count Then 'Catch special case: where duplicate keyframes causes keyframeObjects to be identical to parameter
                ' Walks backwards so RemoveAt does not shift entries not yet visited; drops every
                ' stored keyframe whose id is absent from the incoming list.
                For i = Me.KeyframeObjects.Count - 1 To 0 Step -1
                    Dim ct As Boolean = False
                    For Each k1 In keyframeObjects
                        If Me.KeyframeObjects(i).id = k1.id Then
                            ct = True
                            Exit For
                        End If
                    Next
                    If ct = False Then 'Removing duplicate or nonexistent entry
                        Me.KeyframeObjects.RemoveAt(i) 'Remove extra keyframes in Keyframes
                    End If
                Next

                ' Records the id of the last keyframe added in this call so the rebuild loop below
                ' can select it again.
                Dim reselect As Guid 'Save id, re-select after update
                For Each k In keyframeObjects
                    Dim ct As Boolean = False
                    For Each k3 In Me.KeyframeObjects
                        If k3.id = k.id Then
                            ct = True
                            Exit For
                        End If
                    Next
                    If ct = False Then 'Add new entry if not present
                        reselect = k.id
                        ' A newly added keyframe becomes SelectedKeyframe; with several new ones,
                        ' the last one wins.
                        SelectedKeyframe = k
                        ' KeyframeObjects receives k.Clone, while the uiKeyframes built below are
                        ' given the caller's k rather than this stored entry.
                        Me.KeyframeObjects.Add(k.Clone)
                    End If
                Next
                ' Detaches every handler before dropping the old controls so discarded uiKeyframes
                ' no longer call into this timeline.
                For Each k In Me.Keyframes 'Remove all old uiKeyframes
                    RemoveHandler k.toggled, AddressOf keySelected
                    RemoveHandler k.MouseDoubleClick, AddressOf doubleClicked
                    RemoveHandler k.MouseDown, AddressOf uiKeyframeTimeline_MouseDown
                    RemoveHandler k.Delete, AddressOf deleteKey
                    RemoveHandler k.SelectKeyTime, AddressOf selectKeyTime
                    uiControls.Remove(k)
                Next
                Me.Keyframes.Clear()
                ' uiKeyframes are created only when Duration is positive, since their positions
                ' divide by Duration; otherwise Keyframes stays empty until a later call.
                If Duration > 0 Then
                    For Each k In keyframeObjects
                        Dim new_key As New uiKeyframe(Me.Parent, k)
                        Me.Keyframes.Add(new_key)

                        AddHandler new_key.toggled, AddressOf keySelected
                        AddHandler new_key.MouseDoubleClick, AddressOf doubleClicked
                        AddHandler new_key.MouseDown, AddressOf uiKeyframeTimeline_MouseDown
                        AddHandler new_key.Delete, AddressOf deleteKey
                        AddHandler new_key.SelectKeyTime, AddressOf selectKeyTime
                        uiControls.Add(new_key)

                        If k.id = reselect Then SelectedKeyframe = k
                        ' Shows the selected keyframe as toggled through setValueSilently rather
                        ' than through keySelected.
                        If SelectedKeyframe IsNot Nothing AndAlso k.id = SelectedKeyframe.id Then
                            new_key.setValueSilently(True)
                        End If
                    Next
                    Me.layout()
                End If
            Else 'Selective update
                ' In this branch the incoming ids match KeyframeObjects one for one, so
                ' updateKeyframe returns True for each, and the layout below runs whenever the
                ' list is non-empty and Duration is positive, even if no keyTime changed.
                Dim Update_istrue As Boolean = False
                For Each k In keyframeObjects
                    If updateKeyframe(k) Then Update_istrue = True 'Update all existing keyframes
                Next

                If Duration > 0 And Update_istrue Then
                    layout()
                End If
            End If
        End If
    End Sub

    Public SelectedKeyframe As effectKeyframe
    ''' <summary>
    ''' Returns whether baseKey.id is stored. Only when the stored keyTime differs does it copy the
    ''' time to the stored keyframe and to the matching uiKeyframe's keyObject and replace the
    ''' stored controls with baseKey's; with an equal keyTime the controls are left as they were.
    ''' </summary>
    Private Function updateKeyframe(baseKey As effectKeyframe) As Boolean
        'Update a specific keyframe
        Dim ct As Boolean = False
        For i = 0 To KeyframeObjects.Count - 1
            If KeyframeObjects(i).id = baseKey.id Then
                ct = True
            End If
            If KeyframeObjects(i).id = baseKey.id AndAlso baseKey.keyTime <> KeyframeObjects(i).keyTime Then
                KeyframeObjects(i).keyTime = baseKey.keyTime
                For Each k In Keyframes
                    If k.keyObject.id = baseKey.id Then k.keyObject.keyTime = baseKey.keyTime
                Next
                KeyframeObjects(i).controls.Clear()
                For Each c In baseKey.controls
                    KeyframeObjects(i).controls.Add(c)
                Next
                Exit For

            End If
        Next
        Return ct
    End Function

    ''' <summary>
    ''' Compares ids position by position, so the same keyframes in another order count as
    ''' different: [a, b] against [b, a] returns False and forces a full rebuild in SetKeyframes.
    ''' </summary>
    Private Function isEqual(lstA As List(Of effectKeyframe), lstB As List(Of effectKeyframe)) As Boolean
        If lstA Is Nothing And lstB Is Nothing Then Return True
        If lstA IsNot Nothing And lstB Is Nothing Then Return False
        If lstB IsNot Nothing And lstA Is Nothing Then Return False
        If lstA.Count <> lstB.Count Then Return False

        For i = 0 To lstA.Count - 1
            If lstA(i).id <> lstB(i).id Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns False only when a stored keyframe with key's id has the same keyTime; an id that is
    ''' not stored returns True.
    ''' </summary>
    Private Function isLayoutChanged(key As effectKeyframe) As Boolean
        'Only true if keytime is changed
        For Each k In KeyframeObjects
            If k.id = key.id Then
                If k.keyTime = key.keyTime Then
                    Return False
                Else
                    Return True
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The top 20% of the height is drawn as a dark band, and keyframes are square markers filling
    ''' the remaining 80%.
    ''' </summary>
    Private topMarginFactor As Double = 0.2

    ''' <summary>
    ''' Centres each keyframe square on its time position. Example: Width 400, Height 50, Duration
    ''' 10, keyTime 2.5, viewScale 1 gives h 40 and posHoriz 100, so the square sits at X + 80, Y +
    ''' 10, 40 by 40.
    ''' </summary>
    Private Sub layout()
        Dim h As Integer = CInt(Bounds.Height * (1 - topMarginFactor))
        Dim posHoriz As Integer

        If Duration > 0 Then
            For i = 0 To Keyframes.Count - 1
                ' The dragged keyframe is skipped so a layout during the drag does not pull it
                ' back to its stored time while MouseMove positions it.
                If Not IsNothing(draggingKeyframe) AndAlso draggingKeyframe Is Keyframes(i) Then
                    'Do nothing
                Else
                    posHoriz = viewScale * Bounds.Width * (Keyframes(i).keyObject.keyTime / Duration)
                    Keyframes(i).Bounds = New Rectangle(X + CInt(posHoriz - h / 2), Y + CInt(Bounds.Height * topMarginFactor), h, h)
                    Keyframes(i).Control_Resize(Me, New EventArgs)
                    Parent.Invalidate(Bounds)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Paint order matters: background, fade shading, the top band, then the child keyframes
    ''' through the base draw, and the time line last so it stays on top.
    ''' </summary>
    Public Overrides Sub draw(gr As Graphics)
        'Draw background
        gr.FillRectangle(uiElements.PanelDim, Bounds)

        'Draw fade regions
        If Duration > 0 Then
            gr.FillRectangle(uiElements.ContentDark, New Rectangle(X, Y, Me.timeToPixels(FadeIn), Height))
            ' The fade-out span is measured back from the right edge; both fades go through
            ' timeToPixels, which is reached only when Duration is positive.
            gr.FillRectangle(uiElements.ContentDark, New Rectangle(Bounds.Right - Me.timeToPixels(FadeOut), Y, Me.timeToPixels(FadeOut), Height))
        End If

        gr.FillRectangle(uiElements.ContentDark, New Rectangle(X, Y, Width, CInt(Height * topMarginFactor)))

        'Draw controls
        MyBase.draw(gr)

        'Draw current time
        If Duration > 0 Then
            Dim posHoriz As Integer = X + Me.timeToPixels(Time)
            gr.DrawLine(Pens.White, New Point(posHoriz, Bounds.Y), New Point(posHoriz, Bounds.Bottom))
        End If
    End Sub

    ''' <summary>
    ''' Makes selection exclusive: every key is cleared silently, then the sender is recorded as
    ''' SelectedKeyframe and shown selected.
    ''' </summary>
    Private Sub keySelected(sender As Object, e As EventArgs)
        For Each kf In Keyframes
            kf.setValueSilently(False)
        Next
        Dim k As uiKeyframe = CType(sender, uiKeyframe)
        SelectedKeyframe = k.keyObject
        k.setValueSilently(True) '"Toggle" self
    End Sub

    Private Sub deleteKey(sender As Object, e As EventArgs)
        'Delete passed keyframe
        Dim k As uiKeyframe = CType(sender, uiKeyframe)
        deleteKeyframe(k.keyObject.id)
    End Sub

    ''' <summary>
    ''' Does nothing if no uiKeyframe carries the id. SelectedKeyframe is cleared whichever keyframe
    ''' was selected, and KeyframeDeleted is raised with the removed keyObject as sender.
    ''' </summary>
    Public Sub deleteKeyframe(id As Guid)
        'Delete keyframe with given id
        Dim ki As uiKeyframe = Nothing
        For Each k In Keyframes
            If k.keyObject.id = id Then 'Passed keyframe
                ki = k
                Exit For
            End If
        Next

        If Not ki Is Nothing Then
            Keyframes.Remove(ki)
            uiControls.Remove(ki)

            For Each k In KeyframeObjects
                If k.id = id Then
                    ' Exit For straight after Remove stops the For Each before it steps over the
                    ' changed list, which would throw.
                    KeyframeObjects.Remove(k)
                    Exit For
                End If
            Next

            SelectedKeyframe = Nothing
            RaiseEvent KeyframeDeleted(ki.keyObject, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' A double-click selects the keyframe and also seeks Time to it.
    ''' </summary>
    Private Sub doubleClicked(sender As Object, e As MouseEventArgs)
        selectKeyTime(sender, New EventArgs)
    End Sub

    Private Sub selectKeyTime(sender As Object, e As EventArgs)
        For Each kf In Keyframes
            kf.setValueSilently(False)
        Next
        Dim k As uiKeyframe = CType(sender, uiKeyframe)
        SelectedKeyframe = k.keyObject
        k.setValueSilently(True) '"Toggle" self
        ' Goes through the Time property, so TimeChanged is raised.
        Time = k.keyObject.keyTime 'Seek time
    End Sub

    ''' <summary>
    ''' True from a left press inside the bounds until the next left release anywhere; MouseMove
    ''' acts only while it is set.
    ''' </summary>
    Dim dragging As Boolean = False
    Private draggingKeyframe As uiKeyframe
    Private Sub uiKeyframeTimeline_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left And dragging Then
            If draggingKeyframe IsNot Nothing Then
                ' Writes the new time straight into the dragged keyObject and moves the marker
                ' with setPosition; KeyframeMoved waits until release.
                draggingKeyframe.keyObject.keyTime = pixelsToTime(e.Location.X)
                draggingKeyframe.setPosition(e.X)
            Else
                ' With no keyframe under the press, dragging scrubs Time and raises TimeChanged on
                ' every move.
                Me.Time = pixelsToTime(e.Location.X)
            End If
            Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Also wired to each uiKeyframe's MouseDown in SetKeyframes. The first keyframe whose bounds
    ''' contain the point becomes draggingKeyframe; a press on empty space clears the selection and
    ''' seeks.
    ''' </summary>
    Private Sub uiKeyframeTimeline_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If Bounds.Contains(e.Location) And e.Button = Windows.Forms.MouseButtons.Left Then
            dragging = True
            For Each k In Keyframes
                If k.Bounds.Contains(e.Location) Then
                    draggingKeyframe = k
                    Exit For
                End If
            Next

            If draggingKeyframe Is Nothing Then
                SelectedKeyframe = Nothing
                For Each kf In Keyframes
                    kf.setValueSilently(False)
                Next
                Me.Time = pixelsToTime(e.Location.X) 'Seek time
            End If
            Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Listens to GlobalMouseUp so a release outside the control still ends the drag. KeyframeMoved
    ''' fires on every left release after pressing a keyframe, even without movement.
    ''' </summary>
    Private Sub uiKeyframeTimeline_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.GlobalMouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If dragging And Not IsNothing(draggingKeyframe) Then
                RaiseEvent KeyframeMoved(draggingKeyframe.keyObject, New EventArgs)
            End If
            dragging = False
            draggingKeyframe = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Moves the playhead without raising TimeChanged; the line appears at the new position on the
    ''' next draw.
    ''' </summary>
    Public Sub SetTimeSilently(t As Double)
        _time = t ' Do not trigger redraw
    End Sub
    ''' <summary>
    ''' Returns an offset from X, not an absolute coordinate. Callers check Duration &gt; 0 first,
    ''' because a zero Duration makes the quotient infinite or NaN and the conversion to Integer
    ''' throws.
    ''' </summary>
    Private Function timeToPixels(t As Double) As Integer
        Return viewScale * Bounds.Width * (t / Duration)
    End Function

    ''' <summary>
    ''' Inverse mapping from an absolute x, without viewScale. Example: Bounds.Left 50, Width 400,
    ''' Duration 10 and pixels 250 give (200 / 400) * 10 = 5.
    ''' </summary>
    Private Function pixelsToTime(pixels As Integer) As Double
        Return ((pixels - Bounds.Left) / Bounds.Width) * Duration
    End Function

    ''' <summary>
    ''' Re-positions the keyframes whenever the control's size changes.
    ''' </summary>
    Private Sub uiKeyframeTimeline_Resized(sender As Object, e As EventArgs) Handles Me.Resized
        layout()
    End Sub

End Class
