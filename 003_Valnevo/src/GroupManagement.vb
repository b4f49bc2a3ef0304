''' <summary>
''' Manages group output for a show held in a shared ShowData. It collects per-group attribute
''' snapshots, turns overrides into time-shifted tracking data, and moves the selection between
''' sibling groups. It also releases overrides and starts attribute transitions. Release methods
''' follow a fixed order: clear overrides, RecalculateOverrides on the whole group tree, re-seek the
''' transport only when it is stopped, then raise invalidatePanels so listeners reload.
''' </summary>
Public Class GroupManagement

    Event SelectionChanged(ByVal gl As List(Of Group))
    Event invalidatePanels()
    Dim showManager As ShowData
    ''' <summary>
    ''' When False, addTransition skips timed transitions. It writes the override directly on
    ''' selected groups, or adds a zero-length transition for a given group.
    ''' </summary>
    Public crossfadeEnabled As Boolean = True

    Public Sub New(sm As ShowData)
        showManager = sm
    End Sub

    ''' <summary>
    ''' Walks the group tree depth first and appends one GroupData per leaf group (no children) to
    ''' output. A leaf with no profile adds nothing, so output can hold fewer entries than there are
    ''' leaves.
    ''' </summary>
    Public Sub getLiveData(ByVal g As Group, ByVal output As List(Of GroupData))
        Dim childCount As Integer = g.getChildCount

        If childCount = 0 Then
            Dim gd As GroupData = New GroupData(g.getTypeList, False)
            gd.groupID = g.getID
            If Not IsNothing(g.getProfile) Then
                Dim atts As effectAttributes = g.getProfile.getAttributeData
                Dim attData As New AttributeList(g.getTypeList)
                ' Copies the profile's attribute values into a fresh list by index and marks each
                ' one tracked. This assumes the profile and the group's type list share attribute
                ' order and count.
                For i = 0 To atts.getAttributeCount - 1
                    attData.getAttributeByIndex(i).track = True
                    attData.getAttributeByIndex(i).setValue(atts.getAttributeByIndex(i).value, 0)
                Next
                gd.attributes = attData
                gd.groupName = g.getName
                output.Add(gd)
            End If
        Else
            For i = 0 To childCount - 1
                getLiveData(g.getChild(i), output)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same leaf walk as getLiveData, but it takes each leaf's shadow attributes as they are and
    ''' includes every leaf, with no profile check.
    ''' </summary>
    Public Sub getShadowData(ByVal g As Group, ByVal output As List(Of GroupData))
        Dim childCount As Integer = g.getChildCount
        If childCount = 0 Then
            Dim gd As GroupData = New GroupData(g.getTypeList, False)
            gd.groupID = g.getID
            gd.attributes = g.getShadows
            gd.groupName = g.getName
            output.Add(gd)
        Else
            For i = 0 To childCount - 1
                getShadowData(g.getChild(i), output)

            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds a result that keeps destination's groupID. Only attributes tracked in source or
    ''' destination are filled. If destination's age is at least source's, the value is faded toward
    ''' destination and takes destination's age. Otherwise the source value and age are kept.
    ''' </summary>
    Private Function mergeAttributes(ByVal source As GroupData, ByVal destination As GroupData, ByVal percent As Double) As GroupData
        Dim output As GroupData = New GroupData(source.attributes.getTypeList, True)
        output.groupID = destination.groupID
        With output.attributes
            For i = 0 To source.attributes.getAttributeCount - 1
                If (source.attributes.getAttributeByIndex(i).track Or destination.attributes.getAttributeByIndex(i).track) Then
                    If destination.attributes.getAttributeByIndex(i).age >= source.attributes.getAttributeByIndex(i).age Then
                        .getAttributeByIndex(i).setValue(crossFade(source.attributes.getAttributeByIndex(i).value, destination.attributes.getAttributeByIndex(i).value, percent), 0)
                        .getAttributeByIndex(i).age = destination.attributes.getAttributeByIndex(i).age
                        .getAttributeByIndex(i).track = True
                    Else
                        .getAttributeByIndex(i).setValue(crossFade(source.attributes.getAttributeByIndex(i).value, source.attributes.getAttributeByIndex(i).value, percent), 0)
                        .getAttributeByIndex(i).age = source.attributes.getAttributeByIndex(i).age
                        .getAttributeByIndex(i).track = True
                    End If
                End If
            Next
        End With
        Return output
    End Function
    ''' <summary>
    ''' Linear blend from source toward destination, rounded by CInt. For example, source 100,
    ''' destination 200, percent 0.25 gives 100 - (-100 * 0.25) = 125. A negative percent is clamped
    ''' to 0 and returns source.
    ''' </summary>
    Private Function crossFade(ByVal source As Double, ByVal destination As Double, ByVal percent As Double) As Integer
        If percent < 0 Then percent = 0
        Return CInt(source - ((source - destination) * percent))
    End Function

    ''' <summary>
    ''' Looks for grp among its parent's children and raises SelectionChanged with the sibling
    ''' before it. Nothing is raised for a root group or for the first child.
    ''' </summary>
    Public Sub selectPreviousGroup(ByVal grp As Group)
        Dim parent As Group = grp.getParent

        If Not IsNothing(parent) Then
            For i = 0 To parent.getChildCount - 1
                If parent.getChild(i) Is grp Then
                    If i > 0 Then
                        Dim lst As New List(Of Guid)
                        lst.Add(parent.getChild(i - 1).getID)
                        Dim lst2 As New List(Of Group)
                        lst2.Add(parent.getChild(i - 1))
                        RaiseEvent SelectionChanged(lst2)

                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Mirror of selectPreviousGroup that picks the following sibling. Nothing is raised when grp
    ''' is the last child.
    ''' </summary>
    Public Sub selectNextGroup(ByVal grp As Group)
        Dim parent As Group = grp.getParent

        If Not IsNothing(parent) Then
            For i = 0 To parent.getChildCount - 1
                If parent.getChild(i) Is grp Then
                    If i < parent.getChildCount - 1 Then
                        Dim lst As New List(Of Guid)
                        lst.Add(parent.getChild(i + 1).getID)
                        Dim lst2 As New List(Of Group)
                        lst2.Add(parent.getChild(i + 1))
                        RaiseEvent SelectionChanged(lst2)

                    End If
                End If
            Next
        End If
    End Sub

    Public Sub releaseGroups(Optional ByVal releaseAll As Boolean = False)
        If releaseAll = False Then
            'Release selected groups
            For Each g In showManager.selectedGroups
                g.clearOverrides(True)
                g.clearPalettes()
            Next
        Else
            'Release everything
            showManager.groups.clearOverrides(True)
            showManager.groups.clearPalettes()
        End If
        showManager.groups.RecalculateOverrides()
        ' Re-applies the current TimeHandler.time only while stopped. During playback the
        ' transport's own advance is left to update output.
        If Not showManager.transport.isPlaying Then
            showManager.transport.setPosition(TimeHandler.time, False, True, True)
        End If

        RaiseEvent invalidatePanels() 'Issue panel reload
    End Sub
    Public Sub releaseGroupAttribute(ByVal attr As Integer)
        'Release just a single attribute
        For Each g In showManager.selectedGroups
            g.clearOverrideValue(attr, True)
        Next
        showManager.groups.RecalculateOverrides()
        If Not showManager.transport.isPlaying Then
            showManager.transport.setPosition(TimeHandler.time, False, True, True)
        End If

        RaiseEvent invalidatePanels() 'Issue panel reload

    End Sub
    ''' <summary>
    ''' Overload that releases one attribute on a single given group instead of on the current
    ''' selection.
    ''' </summary>
    Public Sub releaseGroupAttribute(ByVal grp As Group, ByVal attr As Integer)
        'Release just a single attribute
        grp.clearOverrideValue(attr, True)

        showManager.groups.RecalculateOverrides()
        If Not showManager.transport.isPlaying Then
            showManager.transport.setPosition(TimeHandler.time, False, True, True)
        End If

        RaiseEvent invalidatePanels() 'Issue panel reload

    End Sub
    ''' <summary>
    ''' Pre-order recursion that appends one entry per non-ignored group, with its override data and
    ''' palette IDs, into gData and returns that same list. Children are still visited when their
    ''' parent is ignored.
    ''' </summary>
    Public Function createTrackingData(ByVal gData As List(Of GroupData), ByVal g As Group, ByVal keyTime As Double) As List(Of GroupData)


        Dim gs As GroupData = New GroupData(g.getTypeList, True)

        If g.isIgnored = False Then
            gs.attributes = g.getOverrideData
            gs.groupID = g.getID


            For i = 0 To gs.attributes.getAttributeCount - 1
                Dim att As AttributeData = gs.attributes.getAttributeByIndex(i)

                ' Each keyframe is copied out, shifted by keyTime and stored back into the list.
                ' For example, a key at 1.5 with keyTime 10 becomes 11.5.
                If att.values.Count > 0 Then
                    For a = 0 To att.values.Count - 1
                        Dim kf As AttributeData.keyframe = att.values(a)
                        kf.time += keyTime
                        att.values(a) = kf
                    Next
                End If
            Next

            Dim plts As List(Of Guid) = g.getPalettes
            For x = 0 To plts.Count - 1
                gs.palettes.Add(plts(x))

            Next
            gData.Add(gs)
        End If

        For i = 0 To g.getChildCount - 1
            createTrackingData(gData, g.getChild(i), keyTime)
        Next

        Return gData
    End Function


    ''' <summary>
    ''' With g Nothing, the current selection is the target. Otherwise g alone is the target.
    ''' </summary>
    Public Sub addTransition(ByVal g As Group, ByVal attr As Integer, ByVal length As Double, ByVal target As Integer)
        If crossfadeEnabled = True Then
            If IsNothing(g) Then

                ' Each selected group is expanded to its bottom-most children. A transition is
                ' added per leaf, with the selected group passed as the second argument and the
                ' flag True, so one selected parent yields several transitions.
                For i = 0 To showManager.selectedGroups.Count - 1
                    Dim grs As List(Of Group) = New List(Of Group)
                    showManager.selectedGroups(i).getBottomMostChildren(grs)
                    For j = 0 To grs.Count - 1
                        showManager.transitions.addTransition(grs(j), showManager.selectedGroups(i), attr, length, target, True, Nothing)
                    Next
                Next
            Else
                Dim grs As List(Of Group) = New List(Of Group)
                g.getBottomMostChildren(grs)
                For j = 0 To grs.Count - 1
                    showManager.transitions.addTransition(grs(j), Nothing, attr, length, target, False, Nothing)
                Next
            End If
        Else
            If IsNothing(g) Then

                For i = 0 To showManager.selectedGroups.Count - 1
                    showManager.selectedGroups(i).setOverrideValue(attr, target, True, True, Nothing)
                Next
            Else
                ' With crossfading off, a zero-length transition is added to g itself, not to its
                ' leaves. The Nothing case instead sets the override directly on each selected
                ' group.
                showManager.transitions.addTransition(g, Nothing, attr, 0, target, False, Nothing)
            End If
        End If


    End Sub
End Class
