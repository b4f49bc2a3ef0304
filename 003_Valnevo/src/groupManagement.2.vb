Public Class groupManagement
    Private showManager As showData
    Public crossfadeEnabled As Boolean = True

    Public Event SelectionChanged(gl As List(Of group))
    Public Event invalidatePanels()
    Public Sub New(sm As showData)
        showManager = sm
    End Sub
    ''' <summary>
    ''' Leaf groups without a profile add nothing to output. Results are appended in child order,
    ''' depth first.
    ''' </summary>
    Public Sub getLiveData(g As group, output As List(Of groupData))
        ' Determine how to handle the group based on whether it has children or not
        If g.getChildCount = 0 Then
            ' Directly get attribute data for profile-level types which have no children
            Dim gData As New groupData(g.getTypeList, False)
            gData.groupID = g.getID

            If Not IsNothing(g.getProfile) Then
                ' Get the attribute table for the profile and then create a new attribute table for the settings helper
                Dim attrData As effectAttributes = g.getProfile.getAttributeData
                Dim attributeTable As New AttributeList(g.getTypeList)

                ' Iterate over the attribute table of the profile and get the values from it by attribute index
                For i = 0 To attrData.getAttributeCount - 1
                    ' Every live value is marked tracked, so it takes part in a later merge.
                    attributeTable.getAttributeByIndex(i).track = True
                    attributeTable.getAttributeByIndex(i).setValue(attrData.getAttributeByIndex(i).value, 0)
                Next

                ' Set the attribute table of the group data
                gData.attributes = attributeTable
                gData.groupName = g.getName
                output.Add(gData)
            End If
        Else

            ' Recurse this function for each child of the group until the profile-level is reached
            For i = 0 To g.getChildCount - 1
                getLiveData(g.getChild(i), output)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Leaf shadow tables are added directly, not copied, so later changes to an entry affect the
    ''' group's shadows.
    ''' </summary>
    Public Sub getShadowData(g As group, output As List(Of groupData))
        ' Determine how to handle the group based on whether it has children or not
        If g.getChildCount = 0 Then
            ' Directly get attribute data for profile-level types which have no children
            Dim gData As New groupData(g.getTypeList, False)
            gData.groupID = g.getID
            gData.attributes = g.getShadows
            gData.groupName = g.getName
            output.Add(gData)
        Else

            ' Recurse this function for each child of the group until the profile-level is reached
            For i = 0 To g.getChildCount - 1
                getShadowData(g.getChild(i), output)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The result is built from the source's type list, and destination attributes are read at the
    ''' same indexes, so both must share that layout. Attributes tracked in neither input keep the
    ''' defaults of the new groupData.
    ''' </summary>
    Private Function mergeAttributes(source As groupData, destination As groupData, percent As Double) As groupData
        Dim rv As New groupData(source.attributes.getTypeList, True)
        rv.groupID = destination.groupID
        With rv.attributes
            For i = 0 To source.attributes.getAttributeCount - 1
                ' Tracked on either side is enough for the attribute to be tracked in the result.
                If source.attributes.getAttributeByIndex(i).track Or destination.attributes.getAttributeByIndex(i).track Then
                    ' If the destination has a greater age, then crossfade between their values
                    ' It should be noted that if both have the same age, then the destination wins out in this case
                    If destination.attributes.getAttributeByIndex(i).age >= source.attributes.getAttributeByIndex(i).age Then
                        .getAttributeByIndex(i).setValue(crossFade(source.attributes.getAttributeByIndex(i).value, destination.attributes.getAttributeByIndex(i).value, percent), 0)
                        .getAttributeByIndex(i).age = destination.attributes.getAttributeByIndex(i).age
                        .getAttributeByIndex(i).track = True
                        ' Otherwise, keep the value and age of the source
                    Else
                        ' Fading the source value against itself gives the source value, passed
                        ' through the integer conversion.
                        .getAttributeByIndex(i).setValue(crossFade(source.attributes.getAttributeByIndex(i).value, source.attributes.getAttributeByIndex(i).value, percent), 0)
                        .getAttributeByIndex(i).age = source.attributes.getAttributeByIndex(i).age
                        .getAttributeByIndex(i).track = True
                    End If
                End If
            Next
        End With
        Return rv
    End Function
    ''' <summary>
    ''' Percent is clamped at 0 but not at 1. For example, source 100, destination 200 and percent
    ''' 0.25 give 100 - (-100 * 0.25) = 125. CInt rounds half to even.
    ''' </summary>
    Private Function crossFade(source As Double, destination As Double, percent As Double) As Integer
        If percent < 0 Then percent = 0
        Return CInt(source - ((source - destination) * percent))
    End Function
    Public Sub selectPreviousGroup(grp As group)
        ' A group without a parent, or the first child, leaves the selection unchanged.
        Dim pa As group = grp.getParent
        If Not IsNothing(pa) Then
            For i = 0 To pa.getChildCount - 1
                ' The match is by reference, not by ID.
                If pa.getChild(i) Is grp Then
                    If i > 0 Then
                        Dim iD As New List(Of Guid)
                        iD.Add(pa.getChild(i - 1).getID)
                        Dim gList As New List(Of group)
                        gList.Add(pa.getChild(i - 1))
                        RaiseEvent SelectionChanged(gList)
                    End If
                End If
            Next
        End If
    End Sub
    Public Sub selectNextGroup(grp As group)
        ' A group without a parent, or the last child, leaves the selection unchanged.
        Dim pa As group = grp.getParent
        If Not IsNothing(pa) Then
            For i = 0 To pa.getChildCount - 1
                If pa.getChild(i) Is grp Then
                    If i < pa.getChildCount - 1 Then
                        Dim iD As New List(Of Guid)
                        iD.Add(pa.getChild(i + 1).getID)
                        Dim gList As New List(Of group)
                        gList.Add(pa.getChild(i + 1))
                        RaiseEvent SelectionChanged(gList)
                    End If
                End If
            Next
        End If
    End Sub
    Public Sub releaseGroups(Optional releaseAll As Boolean = False)
        If Not releaseAll Then
            ' Clear all overrides and palettes on the selected groups
            For Each g As group In showManager.selectedGroups
                g.clearOverrides(True)
                g.clearPalettes()
            Next
        Else
            showManager.groups.clearOverrides(True)
            showManager.groups.clearPalettes()
        End If
        ' Overrides are recalculated after clearing so the release takes effect. When stopped, the
        ' transport is repositioned at the current time to refresh output. While playing, the
        ' position is left as it is.
        showManager.groups.RecalculateOverrides()
        If Not showManager.transport.isPlaying Then showManager.transport.setPosition(timeHandler.time, False, True, True)
        RaiseEvent invalidatePanels()
    End Sub
    Public Sub releaseGroupAttribute(attr As Integer)
        ' Clear the specific attribute on all selected groups
        For Each g As group In showManager.selectedGroups
            g.clearOverrideValue(attr, True)
        Next
        showManager.groups.RecalculateOverrides()
        If Not showManager.transport.isPlaying Then showManager.transport.setPosition(timeHandler.time, False, True, True)
        RaiseEvent invalidatePanels()
    End Sub
    Public Sub releaseGroupAttribute(grp As group, attr As Integer)
        ' Clear the specific attribute on the given group
        grp.clearOverrideValue(attr, True)
        showManager.groups.RecalculateOverrides()
        If Not showManager.transport.isPlaying Then showManager.transport.setPosition(timeHandler.time, False, True, True)
        RaiseEvent invalidatePanels()
    End Sub
    Public Function createTrackingData(gData As List(Of groupData), g As group, keyTime As Double) As List(Of groupData)
        ' Create the group data for the override data on the group
        Dim data As New groupData(g.getTypeList, True)
        ' An ignored group adds no entry, but its children are still visited below.
        If Not g.isIgnored Then
            data.attributes = g.getOverrideData
            data.groupID = g.getID
            For i = 0 To data.attributes.getAttributeCount - 1
                ' Adjust the time of the keyframe values by the key time to add data to the end of the dataset
                Dim attr As AttributeData = data.attributes.getAttributeByIndex(i)
                If attr.values.Count > 0 Then
                    For k = 0 To attr.values.Count - 1
                        Dim kF As AttributeData.keyframe = attr.values(k)
                        ' This shifts keys to follow the existing data, so a key at 1.5 with
                        ' keyTime 10 lands at 11.5.
                        kF.time += keyTime
                        ' The changed keyframe is stored back at index k so the shift holds.
                        attr.values(k) = kF
                    Next
                End If
            Next
            ' Copy the palette data from the group
            Dim palList As List(Of Guid) = g.getPalettes
            For i = 0 To palList.Count - 1
                data.palettes.Add(palList.Item(i))
            Next

            ' Add the group data to the list
            gData.Add(data)
        End If
        ' Iterate in to the children of the group
        For i = 0 To g.getChildCount - 1
            createTrackingData(gData, g.getChild(i), keyTime)
        Next
        ' Returns the list passed in, with a parent's entry ahead of its children's.
        Return gData
    End Function
    Public Sub addTransition(g As group, attr As Integer, length As Double, target As Integer)
        Dim uID As Guid
        If crossfadeEnabled Then
            ' Nothing means the current selection is the target.
            If g Is Nothing Then
                For i = 0 To showManager.selectedGroups.Count - 1
                    ' For each of the top-most groups, find each bottom-most child and set transitions for the selected values
                    Dim crssGroups As New List(Of group)
                    showManager.selectedGroups(i).getBottomMostChildren(crssGroups)
                    For k = 0 To crssGroups.Count - 1
                        ' With crossfading, the transitions go on the bottom-most children, and
                        ' each selected top group is passed along with them.
                        showManager.transitions.addTransition(crssGroups.Item(k), showManager.selectedGroups(i), attr, length, target, True, uID)
                    Next
                Next
            Else
                Dim crssGroups As New List(Of group)
                g.getBottomMostChildren(crssGroups)
                For k = 0 To crssGroups.Count - 1
                    showManager.transitions.addTransition(crssGroups.Item(k), Nothing, attr, length, target, False, uID)
                Next
            End If
        Else
            If g Is Nothing Then
                For i = 0 To showManager.selectedGroups.Count - 1
                    ' Without crossfading, a selected group gets its override value set directly,
                    ' not on its children.
                    showManager.selectedGroups.Item(i).setOverrideValue(attr, target, True, True, uID)
                Next
            Else
                ' A zero-length transition on the given group itself makes the change immediate.
                showManager.transitions.addTransition(g, Nothing, attr, 0, target, False, uID)
            End If
        End If
    End Sub
End Class
