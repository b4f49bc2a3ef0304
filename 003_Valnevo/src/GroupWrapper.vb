''' <summary>
''' Gives scripts read and write access to the fixture groups of a ShowData: attribute values,
''' names, profiles and DMX addresses, overrides, palettes, hold and selection. Groups are addressed
''' by comma-separated child index paths from the root group. getGroup resolves these paths and
''' getPathForGroup builds them, so the paths returned by getSelectedGroups can be passed straight
''' to the other methods. Lookups that fail return -1, "-1" or 0 rather than throwing, and writes on
''' an unresolved path do nothing.
''' </summary>
Public Class GroupWrapper
    Private showManager As ShowData
    Sub New(sm As ShowData)
        showManager = sm
    End Sub

    ''' <summary>
    ''' attribute is a name mapped to an index through AttributeRegistry. A result of -1 means the
    ''' path did not resolve; it is not an attribute value.
    ''' </summary>
    Public Function getAttribute(ByVal attribute As String, ByVal groupPath As String) As Integer
        Dim group As Group = getGroup(groupPath)
        If IsNothing(group) = Not True Then
            Return group.getOutputValue(AttributeRegistry.getIndex(attribute))
        Else
            Return -1
        End If
    End Function

    Public Function getName(ByVal groupPath As String) As String
        Dim group As Group = getGroup(groupPath)
        If IsNothing(group) = Not True Then
            Return group.getName
        Else
            Return "-1"
        End If
    End Function

    Public Function getChildCount(ByVal groupPath As String) As Integer
        Dim group As Group = getGroup(groupPath)
        If IsNothing(group) = Not True Then
            Return group.getChildCount
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the profile's path, or "-1" when either the group or its profile is missing.
    ''' </summary>
    Public Function getProfileName(ByVal groupPath As String) As String
        Dim group As Group = getGroup(groupPath)
        If IsNothing(group) = Not True Then
            Dim profile As Profile = group.getProfile
            If IsNothing(profile) = Not True Then
                Return profile.getPath()
            Else
                Return "-1"
            End If
        Else
            Return "-1"
        End If
    End Function

    ''' <summary>
    ''' index selects one entry of the profile's address list, and the result is "universe,address"
    ''' text, such as "0,17" for universe 0, address 17. Any missing group or profile, or an index
    ''' at or past the count, gives "-1".
    ''' </summary>
    Public Function getAddress(ByVal groupPath As String, ByVal index As Integer) As String
        Dim group As Group = getGroup(groupPath)
        If IsNothing(group) = Not True Then
            Dim profile As Profile = group.getProfile
            If IsNothing(profile) = Not True Then
                Dim addressList As List(Of Output.UniverseAddress) = profile.getAddressList()
                If index < addressList.Count Then
                    Dim address As Output.UniverseAddress = addressList(index)
                    Return address.Universe.ToString & "," & address.Address.ToString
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

    ''' <summary>
    ''' Zero covers a missing group, a missing profile and an empty address list alike.
    ''' </summary>
    Public Function getAddressCount(ByVal groupPath As String) As Integer
        Dim group As Group = getGroup(groupPath)
        If IsNothing(group) = Not True Then
            Dim profile As Profile = group.getProfile
            If IsNothing(profile) = Not True Then
                Return profile.getAddressList().Count
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    Public Function getProfileLength(ByVal groupPath As String) As Integer
        Dim group As Group = getGroup(groupPath)
        If IsNothing(group) = Not True Then
            Dim profile As Profile = group.getProfile
            If IsNothing(profile) = Not True Then
                Return profile.channelCount
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty array, when no group is selected; otherwise it returns one
    ''' path per selected group, in selection order.
    ''' </summary>
    Public Function getSelectedGroups() As String()
        If showManager.selectedGroups.Count = 0 Then
            Return Nothing
        End If
        Dim paths(showManager.selectedGroups.Count - 1) As String
        For s = 0 To showManager.selectedGroups.Count - 1
            paths(s) = getPathForGroup(showManager.selectedGroups(s), "")
        Next
        Return paths
    End Function

    Public Sub setPaletteOnGroup(ByVal groupPath As String, palette As String)
        Dim g As Group = getGroup(groupPath)
        If IsNothing(g) = Not True Then
            Dim groups As New List(Of Group)
            groups.Add(g)
            showManager.palettes.recallPalette(showManager.palettes.getPaletteGuid(palette), groups)
        End If
    End Sub

    ''' <summary>
    ''' Overrides one attribute on the group at groupPath; the overload below applies the same
    ''' override to each selected group instead.
    ''' </summary>
    Public Sub setAttribute(ByVal attribute As String, ByVal value As Integer, ByVal groupPath As String)
        Dim g As Group = getGroup(groupPath)
        If IsNothing(g) = Not True Then
            g.setOverrideValue(AttributeRegistry.getIndex(attribute), value, True, True, Nothing)
        End If
    End Sub

    Public Sub setAttribute(ByVal attribute As String, ByVal value As Integer)
        For Each g As Group In showManager.selectedGroups
            g.setOverrideValue(AttributeRegistry.getIndex(attribute), value, True, True, Nothing)
        Next
    End Sub

    Public Sub releaseAttribute(ByVal attribute As String, ByVal groupPath As String)
        Dim g As Group = getGroup(groupPath)
        If IsNothing(g) = Not True Then
            ' After clearing, overrides are recalculated across all groups and then the current
            ' TimeHandler time is reapplied through the api, in that order.
            g.clearOverrideValue(AttributeRegistry.getIndex(attribute), True)
            showManager.groups.RecalculateOverrides()
            showManager.api.setTime(TimeHandler.time)
        End If
    End Sub

    ''' <summary>
    ''' Clears every override and palette on the group, then does the same recalculation and time
    ''' reapplication as releaseAttribute.
    ''' </summary>
    Public Sub releaseGroup(ByVal groupPath As String)
        Dim g As Group = getGroup(groupPath)
        If IsNothing(g) = Not True Then
            g.clearOverrides(True)
            g.clearPalettes()
            showManager.groups.RecalculateOverrides()
            showManager.api.setTime(TimeHandler.time)
        End If
    End Sub

    Public Sub lockGroup(ByVal groupPath As String)
        Dim g As Group = getGroup(groupPath)
        If IsNothing(g) = Not True Then
            g.setHold(True)
        End If
    End Sub

    Public Sub unlockGroup(ByVal groupPath As String)
        Dim g As Group = getGroup(groupPath)
        If IsNothing(g) = Not True Then
            g.setHold(False)
        End If
    End Sub

    Public Sub selectGroup(ByVal groupPath As String)
        Dim g As Group = getGroup(groupPath)
        If IsNothing(g) = Not True Then
            ' Adds a group only if it is not yet selected, so changeGroupSelection is called only
            ' when the selection actually changes.
            If showManager.selectedGroups.Contains(g) = False Then
                showManager.selectedGroups.Add(g)
                showManager.changeGroupSelection()
            End If
        End If
    End Sub

    Public Sub deselectGroup(ByVal groupPath As String)
        Dim g As Group = getGroup(groupPath)
        If IsNothing(g) = Not True Then
            If showManager.selectedGroups.Contains(g) Then
                showManager.selectedGroups.Remove(g)
                showManager.changeGroupSelection()
            End If
        End If
    End Sub

    ''' <summary>
    ''' changeGroupSelection is called even when the selection was already empty.
    ''' </summary>
    Public Sub clearSelection()
        showManager.selectedGroups.Clear()
        showManager.changeGroupSelection()
    End Sub

    ''' <summary>
    ''' A path of "" returns the root group itself, while "1,3" goes to child 1 of the root and then
    ''' to its child 3. A part that is not numeric, or whose index is at or past the child count,
    ''' gives Nothing.
    ''' </summary>
    Private Function getGroup(ByVal groupPath As String) As Group
        Dim group As Group = showManager.groups

        If groupPath.Length > 0 Then
            Dim giantChain() As String = groupPath.Split(","c)
            For i = 0 To giantChain.Count - 1
                If IsNumeric(giantChain(i)) Then
                    Dim index As Integer = CInt(giantChain(i))
                    If group.getChildCount() > index Then
                        group = group.getChild(CInt(giantChain(i)))
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Next
        End If
        Return group

    End Function

    ''' <summary>
    ''' Builds the path by climbing through the parents and prepending each group's index among its
    ''' siblings, so a group that is child 3 of child 1 of the root yields "1,3". The root has no
    ''' parent and returns the path built so far, which is "" when called on the root directly. ""
    ''' is also returned if a group is not found among its parent's children.
    ''' </summary>
    Public Function getPathForGroup(g As Group, Optional path As String = "") As String
        Dim parent As Group = g.getParent
        If IsNothing(parent) Then
            Return path
        End If
        For i = 0 To parent.getChildCount - 1
            If parent.getChild(i) Is g Then 'found the group
                ' The first step has no comma to add; later steps prepend "i,".
                If path.Length > 0 Then
                    path = i.ToString & "," & path
                Else
                    path = i.ToString
                End If
                Return getPathForGroup(parent, path)
            End If
        Next
        Return ""
    End Function

End Class
