''' <summary>
''' Exposes the group tree to add-ons through paths of comma-separated child indices from the root
''' group. A path that does not resolve returns -1, "-1" or 0 instead of throwing.
''' </summary>
Public Class groupWrapper
    Private showManager As showData

    Sub New(ByVal sm As showData)
        showManager = sm
    End Sub

    'Returns a group attribute based on the path from the root group node
    Public Function getAttribute(ByVal attribute As String, ByVal groupPath As String) As Integer
        Dim g As group = getGroup(groupPath)

        ' An unresolved path returns -1, the same as any other integer result, so callers cannot
        ' tell the two apart by value.
        If Not IsNothing(g) Then
            Return g.getOutputValue(AttributeRegistry.getIndex(attribute))
        Else
            Return -1
        End If
    End Function

    'Returns a group name based on the path from the root group node
    Public Function getName(ByVal groupPath As String) As String
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            Return g.getName
        Else
            ' Names are strings, so the failure sentinel is the text "-1".
            Return "-1"
        End If
    End Function

    'Get the number of children in a group
    Public Function getChildCount(ByVal groupPath As String) As Integer
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            Return g.getChildCount
        Else
            ' -1 means the path did not resolve, while 0 means the group exists but has no
            ' children.
            Return -1
        End If
    End Function

    'Returns a profile name based on the path from the root group node
    Public Function getProfileName(ByVal groupPath As String) As String
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            Dim p As profile = g.getProfile

            If Not IsNothing(p) Then
                Return p.getPath
            Else
                Return "-1"
            End If
        Else
            Return "-1"
        End If
    End Function

    'Get address for a given index in a group
    Public Function getAddress(ByVal groupPath As String, ByVal index As Integer) As String
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            Dim p As profile = g.getProfile

            If Not IsNothing(p) Then
                Dim addresses As List(Of output.UniverseAddress) = p.getAddressList

                ' The result is "universe,address". For example, universe 1 and address 17 give
                ' "1,17".
                If index >= 0 AndAlso index < addresses.Count Then
                    Return addresses(index).Universe.ToString + "," + addresses(index).Address.ToString
                Else
                    Return "-1"
                End If
            Else
                Return "-1"
            End If
        Else
            Return "-1"
        End If
    End Function

    'Get the number of addresses in a profile
    Public Function getAddressCount(ByVal groupPath As String) As Integer
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            Dim p As profile = g.getProfile

            If Not IsNothing(p) Then
                Dim addresses As List(Of output.UniverseAddress) = p.getAddressList
                Return addresses.Count
            Else
                ' Unlike getChildCount, the counts return 0 for a missing group or profile, so
                ' "missing" and "empty" look the same.
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    'Get the number of channels in a profile
    Public Function getProfileLength(ByVal groupPath As String) As Integer
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            Dim p As profile = g.getProfile

            If Not IsNothing(p) Then
                Return p.channelCount
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    'Get the currently selected groups
    Public Function getSelectedGroups() As String()
        If showManager.selectedGroups.Count = 0 Then
            ' Returns Nothing rather than an empty array when nothing is selected, so callers must
            ' check for it.
            Return Nothing
        Else
            Dim paths(showManager.selectedGroups.Count - 1) As String
            For i As Integer = 0 To showManager.selectedGroups.Count - 1
                ' Paths come back in the order the groups were selected.
                paths(i) = getPathForGroup(showManager.selectedGroups(i))
            Next

            Return paths
        End If
    End Function

    'Set an attribute on a specific group
    Public Sub setAttribute(ByVal attribute As String, ByVal value As Integer, ByVal groupPath As String)
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            g.setOverrideValue(AttributeRegistry.getIndex(attribute), value, True, True, Nothing)
        End If
    End Sub

    'Set an attribute on the current groups
    Public Sub setAttribute(ByVal attribute As String, ByVal value As Integer)
        ' Does nothing when no group is selected.
        For Each g In showManager.selectedGroups
            g.setOverrideValue(AttributeRegistry.getIndex(attribute), value, True, True, Nothing)
        Next
    End Sub

    'Release an attribute override
    Public Sub releaseAttribute(ByVal attribute As String, ByVal groupPath As String)
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            ' Order matters: clear the override, recalculate the whole tree, then re-evaluate at
            ' the current time so the output reflects the release.
            g.clearOverrideValue(AttributeRegistry.getIndex(attribute), True)
            showManager.groups.RecalculateOverrides()

            'Update everything
            showManager.api.setTime(timeHandler.time)
        End If
    End Sub

    'Release a group
    Public Sub releaseGroup(ByVal groupPath As String)
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            g.clearOverrides(True)
            g.clearPalettes()
            showManager.groups.RecalculateOverrides()

            'Update everything
            showManager.api.setTime(timeHandler.time)
        End If
    End Sub

    'Select a group
    Public Sub selectGroup(ByVal groupPath As String)
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            ' The Contains check prevents duplicates and fires changeGroupSelection only when the
            ' selection actually changes.
            If Not showManager.selectedGroups.Contains(g) Then
                showManager.selectedGroups.Add(g)
                showManager.changeGroupSelection()
            End If
        End If
    End Sub

    'Deselect a group
    Public Sub deselectGroup(ByVal groupPath As String)
        Dim g As group = getGroup(groupPath)

        If Not IsNothing(g) Then
            If showManager.selectedGroups.Contains(g) Then
                showManager.selectedGroups.Remove(g)
                showManager.changeGroupSelection()
            End If
        End If
    End Sub

    'Clears the group selection
    Public Sub clearSelection()
        ' Fires changeGroupSelection even if the selection was already empty.
        showManager.selectedGroups.Clear()
        showManager.changeGroupSelection()
    End Sub

    'Gets the group specified by the path
    Private Function getGroup(ByVal groupPath As String) As group
        Dim currentGroup As group = showManager.groups

        ' An empty path means the root group itself.
        If groupPath.Length > 0 Then
            Dim groupLayers() As String = groupPath.Split(","c)

            'Move down the tree until the path is resolved
            For i As Integer = 0 To groupLayers.Count - 1
                ' Every segment must be numeric. For example, "2,0" is child 0 of root child 2,
                ' and "2,a" resolves to Nothing.
                If IsNumeric(groupLayers(i)) Then
                    Dim index As Integer = CInt(groupLayers(i))

                    If currentGroup.getChildCount > index Then
                        currentGroup = currentGroup.getChild(CInt(groupLayers(i)))
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Next

            'Now that we've resolved the path, currentGroup is the group we want to return
            Return currentGroup
        Else
            Return currentGroup
        End If
    End Function

    'Returns the path for a given group
    Public Function getPathForGroup(ByVal g As group, Optional ByVal path As String = "") As String
        'Get the parent
        Dim parent As group = g.getParent

        'Check to see if this is the root group
        If IsNothing(parent) Then
            ' Reaching the root ends the walk. For the root itself this returns "", which getGroup
            ' maps back to the root.
            Return path
        Else
            'Get the index of this guy in the parent
            For i As Integer = 0 To parent.getChildCount - 1
                ' Matches by reference, so the exact instance is found even if another child is
                ' equal to it.
                If parent.getChild(i) Is g Then
                    If path.Length > 0 Then
                        ' Indices are prepended while walking upward. For example, child 0 of root
                        ' child 2 builds "0", then "2,0".
                        path = i.ToString + "," + path
                    Else
                        path = i.ToString
                    End If

                    Return getPathForGroup(parent, path)
                End If
            Next

            Return ""
        End If
    End Function
End Class
