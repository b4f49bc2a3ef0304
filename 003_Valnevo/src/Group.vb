''' <summary>
''' Holds a tree of fixture groups. Each node keeps parallel attribute lists keyed by attribute
''' type: live values, tracking, shadow values, overrides and crossfade scratch. A node that has an
''' instrument Profile feeds its values to that profile for DMX output. Most setters start at one
''' node and recurse to the children with original False, so only the starting node records tracking
''' or override ownership. All instances lock one Shared object, and because SyncLock is reentrant
''' the recursion nests freely. Output takes two passes: preOutput loads overrides, effect modifiers
''' and submasters into leaf profiles, then outputDMX emits them.
''' </summary>
Public Class Group

    Private GroupName As String
    ''' <summary>
    ''' Live value per attribute type. At a leaf with a profile, every value written here through
    ''' setSingleAttribute or crossfadeGroups is also pushed into the profile.
    ''' </summary>
    Private Attributes As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Values recorded by setDataReference at the node where a set started (original True), with
    ''' track marking which types this node set itself.
    ''' </summary>
    Private trackingData As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Second value set written by shadow crossfades, setShadowsByID and palette calls. Nothing in
    ''' it is forwarded to the profile until setOverrideFromShadows turns it into overrides.
    ''' </summary>
    Private shadowData As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Attribute types this node handles. setProfile copies it from the profile and
    ''' updateAttributes rebuilds it as the union of this subtree's types. crossfadeGroups iterates
    ''' it.
    ''' </summary>
    Private typeList As New List(Of Integer)

    ''' <summary>
    ''' When True, outputDMX skips this leaf's profile; setHold spreads the flag to every
    ''' descendant.
    ''' </summary>
    Private holdGroup As Boolean = False
    Private ignoreGroup As Boolean = True

    ''' <summary>
    ''' Child nodes. An empty list marks a leaf, and most methods branch on groups.Count = 0 to
    ''' decide between acting locally and recursing.
    ''' </summary>
    Private groups As New List(Of Group)
    ''' <summary>
    ''' Palette IDs applied at this node. addPalette prunes it to the IDs still carried by some
    ''' leaf's Override entries, and isIgnored treats a non-empty list as active.
    ''' </summary>
    Private palettes As New List(Of Guid)
    ''' <summary>
    ''' Random GUID from the constructor, replaceable through setID. findByID, containsChild,
    ''' crossfade matching and effect lookup all key on it.
    ''' </summary>
    Private id As System.Guid
    Private Parent As Group
    Private instrumentProfile As Profile

    ''' <summary>
    ''' Counter bumped by setDataReference when this node starts tracking an entry.
    ''' </summary>
    Private trackedAttributes As Integer
    ''' <summary>
    ''' Count of Override entries this node owns (track True). containsOverriden and isIgnored read
    ''' it, and clearOverrides resets it to zero.
    ''' </summary>
    Private overridenAttributes As Integer
    ''' <summary>
    ''' Effect container shared with every child created through addChild or insertChild; leaves
    ''' query it by id in preOutput.
    ''' </summary>
    Private Effects As effectContainer

    ''' <summary>
    ''' Per-type override entries. getOutputValue returns an entry's value instead of the live one
    ''' while overrideEnabled is set, and preOutput hands the whole list to the leaf profile.
    ''' </summary>
    Private Override As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Sixty-four submaster levels filled with zero by the constructor, so setSubmaster accepts
    ''' indexes 0 to 63 only.
    ''' </summary>
    Private submasterValues As New List(Of Integer)
    ''' <summary>
    ''' Managed thread ID this node is bound to; -1 means any thread passes isThreadValid.
    ''' </summary>
    Private threadLock As Integer = -1
    Private intensityMaster As Double = 1

    ''' <summary>
    ''' Shared by every instance, so a lock taken anywhere in any tree blocks all other groups until
    ''' released.
    ''' </summary>
    Private Shared syncObject As New Object

    ''' <summary>
    ''' The constructor writes white, Pan 32767 and Tilt 32767 as original sets before any profile
    ''' or child exists, so they land only in this node's own lists and tracking counter. Then it
    ''' fills the submaster slots.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal ef As effectContainer)
        setName(name)
        Effects = ef
        setSingleAttribute(Color.White)
        setSingleAttribute(AttributeRegistry.getIndex("Pan"), 32767)
        setSingleAttribute(AttributeRegistry.getIndex("Tilt"), 32767)
        id = System.Guid.NewGuid()

        For x = 0 To 63
            submasterValues.Add(0)
        Next

    End Sub

    Public Function getID() As Guid
        Return id
    End Function

    Public Sub setID(ByVal inID As Guid)
        id = inID
    End Sub

    Public Function getName() As String
        Return GroupName
    End Function

    ''' <summary>
    ''' Builds a backslash path by recursing to the root. A parent path of "" is not prefixed, so a
    ''' root named "" with child A and grandchild B gives "A\B", while a root named R gives "R\A\B".
    ''' </summary>
    Public Function getPath() As String
        If Not IsNothing(Parent) Then
            Dim parentPath As String = Parent.getPath()
            If parentPath = "" Then
                Return GroupName
            Else
                Return parentPath & "\" & GroupName
            End If
        End If
        Return getName()
    End Function

    ''' <summary>
    ''' Assigns its own value before taking the lock, then pushes the same thread ID to every
    ''' descendant.
    ''' </summary>
    Public Sub setThreadLock(ByVal val As Integer)
        threadLock = val
        SyncLock syncObject
            For Each grp In groups
                grp.setThreadLock(val)
            Next
        End SyncLock
    End Sub

    Public Sub setName(ByVal Name As String)
        GroupName = Name
    End Sub

    Public Function getProfile() As Profile
        Return instrumentProfile
    End Function

    ''' <summary>
    ''' Returns Nothing when index is at or past the end. A negative index passes the Count test and
    ''' makes List.Item throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Function getChild(index As Integer) As Group
        If groups.Count > index Then
            Return groups.Item(index)
        End If
        Return Nothing
    End Function

    Public Function getParent() As Group
        Return Parent
    End Function

    Public Function getOverrideData() As AttributeList
        SyncLock syncObject
            Return Override.Clone()
        End SyncLock
    End Function

    Public Function getAttributeData() As AttributeList
        SyncLock syncObject
            Return Attributes.Clone()
        End SyncLock
    End Function

    ''' <summary>
    ''' Reused output buffer for getShadows. The same object is returned on every call and refilled
    ''' each time, so a caller holding it sees the contents of later calls.
    ''' </summary>
    Private ShadowOut As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Copies only shadow entries whose track flag is set, adding each type to the emptied buffer
    ''' before CopyTo fills it. The return happens after the lock is released.
    ''' </summary>
    Public Function getShadows() As AttributeList
        SyncLock syncObject
            ShadowOut.RemoveAllAttributes()
            For x = 0 To shadowData.getAttributeCount - 1
                If shadowData.getAttributeByIndex(x).track Then
                    ShadowOut.addAttribute(shadowData.getAttributeByIndex(x).type)
                    shadowData.getAttribute(shadowData.getAttributeByIndex(x).type).CopyTo(ShadowOut.getAttribute(shadowData.getAttributeByIndex(x).type))
                End If
            Next
        End SyncLock
        Return ShadowOut
    End Function

    ''' <summary>
    ''' Appends one GroupData per visited node. A node with a profile adds the profile defaults, all
    ''' tracked, and stops without visiting its children. A node without one adds an untracked entry
    ''' over its own types and then recurses. A profile-less root with two profiled leaves therefore
    ''' yields three entries: root, leaf one, leaf two.
    ''' </summary>
    Public Sub getDefaults(ByVal lst As List(Of GroupData))
        SyncLock syncObject

            If Not instrumentProfile Is Nothing Then
                ' The result is built from the defaults' own type list, so index x addresses the
                ' same type in both lists.
                Dim res = New GroupData(instrumentProfile.defaults.getTypeList, True)
                For x = 0 To instrumentProfile.defaults.getAttributeCount - 1
                    res.groupID = id
                    res.groupName = getName()
                    res.attributes.getAttributeByIndex(x).setValue(instrumentProfile.defaults.getAttributeByIndex(x).value)
                    res.attributes.getAttributeByIndex(x).track = True
                Next
                lst.Add(res)
                Return
            End If

            Dim res2 = New GroupData(Attributes.getTypeList, True)
            For x = 0 To Attributes.getAttributeCount - 1
                res2.groupID = id
                res2.groupName = getName()
                res2.attributes.getAttributeByIndex(x).track = False
            Next
            lst.Add(res2)

            For Each grp In groups
                grp.getDefaults(lst)
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Collects current live values only from nodes that have a profile, with every entry tracked.
    ''' Nodes without a profile contribute nothing and just descend, and profiled nodes do not
    ''' descend further.
    ''' </summary>
    Public Sub getAttributeGroupData(ByVal lst As List(Of GroupData))
        SyncLock syncObject

            If Not instrumentProfile Is Nothing Then
                Dim res = New GroupData(Attributes.getTypeList, True)
                For x = 0 To Attributes.getAttributeCount - 1
                    res.groupID = id
                    res.groupName = getName()
                    res.attributes.getAttributeByIndex(x).setValue(Attributes.getAttributeByIndex(x).value)
                    res.attributes.getAttributeByIndex(x).track = True
                Next
                lst.Add(res)
            Else
                For Each grp In groups
                    grp.getAttributeGroupData(lst)
                Next
            End If


        End SyncLock
    End Sub

    Public Function getAttributeCount() As Integer
        Return Attributes.getAttributeCount()
    End Function

    Private Sub setDataReference(ByRef attr As AttributeData, ByRef trk As AttributeData, ByRef shdw As AttributeData, value As Integer, original As Boolean, shadow As Boolean, Optional p As Guid = Nothing)
        ' The value itself is what the leaves pass on to their profiles. Tracking is recorded only
        ' at the group where the value was set (original True). The counter is bumped when an entry
        ' becomes tracked, or whenever it is still zero.
        If Not shadow Then attr.setValue(value)
        ' Only the node where the set started records the value in tracking. The counter rises
        ' when the entry becomes tracked, or whenever it is still zero, so a repeated set of an
        ' already tracked type leaves a non-zero count unchanged.
        If original And Not shadow Then
            trk.setValue(value)
            If Not trk.track = True Or trackedAttributes = 0 Then
                trackedAttributes += 1
            End If
            trk.track = True
        End If

        ' Shadow values are stored only at leaves; at an inner node a shadow call changes nothing
        ' locally, and its values reach the leaves through the recursion in setSingleAttribute.
        If groups.Count = 0 Then
            If shadow Then
                shdw.setValue(value)
                shdw.track = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates this node's entries, then either passes the value to every child with original False
    ''' or, at a leaf, pushes it into the profile. For example, setting Intensity to 40000 on a root
    ''' with two leaves tracks it at the root only, while both leaves store 40000 and forward it to
    ''' their profiles. Shadow sets never reach a profile.
    ''' </summary>
    Public Overloads Sub setSingleAttribute(attrType As Integer, value As Integer, Optional original As Boolean = True, Optional shadow As Boolean = False)
        SyncLock syncObject
            Dim attr As AttributeData = Attributes.getAttribute(attrType)
            Dim track As AttributeData = trackingData.getAttribute(attrType)
            Dim shdw As AttributeData = shadowData.getAttribute(attrType)
            setDataReference(attr, track, shdw, value, original, shadow)

            If groups.Count > 0 Then
                For Each grp In groups
                    grp.setSingleAttribute(attrType, value, False, shadow)
                Next
            Else
                If Not IsNothing(instrumentProfile) And Not shadow Then
                    instrumentProfile.setAttribute(attrType, value)
                End If

            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Scales each 8-bit channel by 256 into the 16-bit attribute range, so 255 becomes 65280 and 0
    ''' stays 0. Each channel is a separate tracked set that recurses like any other.
    ''' </summary>
    Public Overloads Sub setSingleAttribute(value As Color, Optional original As Boolean = True, Optional shadow As Boolean = False)
        SyncLock syncObject
            setSingleAttribute(AttributeRegistry.getIndex("Color Red"), value.R * 256, original, shadow)
            setSingleAttribute(AttributeRegistry.getIndex("Color Green"), value.G * 256, original, shadow)
            setSingleAttribute(AttributeRegistry.getIndex("Color Blue"), value.B * 256, original, shadow)
        End SyncLock
    End Sub

    Public Function getSingleAttribute(t As Integer) As Integer
        SyncLock syncObject
            Dim r As Integer
            Attributes.getAttribute(t)
            r = Attributes.getAttribute(t).value
            Return r
        End SyncLock
    End Function

    ''' <summary>
    ''' Only leaves store the list, each taking its own Clone. Inner nodes pass the same source down
    ''' and keep their own Attributes as they were.
    ''' </summary>
    Public Sub setAttributes(attribs As AttributeList)
        SyncLock syncObject
            If groups.Count = 0 Then
                Attributes = attribs.Clone()
            Else
                For x = 0 To groups.Count - 1
                    groups(x).setAttributes(attribs)
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores the level at this node and every descendant. An index outside 0 to 63 throws from
    ''' List.Item.
    ''' </summary>
    Public Sub setSubmaster(index As Integer, val As Integer, Optional original As Boolean = True)
        SyncLock syncObject
            submasterValues.Item(index) = val
            For Each grp In groups
                grp.setSubmaster(index, val, False)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes the highest of the 64 levels, starting from zero so negative levels never win. For
    ''' example, levels 0, 120, 300 and 50 give 300. That maximum becomes an owned Intensity
    ''' override that also overrides all children.
    ''' </summary>
    Public Sub trackSubmasters()
        Dim i = 0
        For x = 0 To submasterValues.Count - 1
            If submasterValues(x) > i Then
                SyncLock syncObject
                    i = submasterValues(x)
                End SyncLock
            End If
        Next
        setOverrideValue(AttributeRegistry.getIndex("Intensity"), i, True)
    End Sub

    ''' <summary>
    ''' Replaces this node's tracking list only; children are not touched.
    ''' </summary>
    Public Sub setTracking(attribs As AttributeList)
        SyncLock syncObject
            trackingData = attribs.Clone
        End SyncLock
    End Sub

    ''' <summary>
    ''' Moves the palette to the end of the list, first removing an existing copy so no ID appears
    ''' twice. It then walks backwards, so RemoveAt does not skip entries, and drops every palette
    ''' that no leaf below carries in its Override entries. A palette must therefore already be set
    ''' as a leaf override, or this call removes it straight away.
    ''' </summary>
    Public Sub addPalette(p As Guid)
        SyncLock syncObject
            For x = 0 To palettes.Count - 1
                If palettes(x) = p Then
                    palettes.RemoveAt(x)
                    Exit For
                End If
            Next
            palettes.Add(p)

            Dim bList As New List(Of Group)
            getBottomMostChildren(bList)

            For x = palettes.Count - 1 To 0 Step -1
                Dim isValid As Boolean = False
                For Each grp In bList
                    If grp.isPaletteValid(palettes(x)) Then
                        isValid = True
                        Exit For
                    End If
                Next

                If Not isValid Then
                    palettes.RemoveAt(x)
                End If
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' True when any Override entry at this node carries the given palette ID.
    ''' </summary>
    Public Function isPaletteValid(p As Guid) As Boolean
        SyncLock syncObject
            For x = 0 To Override.getAttributeCount - 1
                If Override.getAttributeByIndex(x).paletteID = p Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Lets the palette apply its attributes to this node and then to every descendant. isValid
    ''' becomes True once a node from lst is reached and stays True for that node's whole subtree.
    ''' </summary>
    Public Sub setPaletteRecursive(pal As palette, lst As List(Of Group), Optional isValid As Boolean = False)
        SyncLock syncObject
            If Not isValid Then
                If lst.Contains(Me) Then
                    isValid = True
                End If
            End If

            pal.setAttributes(Me)
            For Each grp In groups
                grp.setPaletteRecursive(pal, lst, isValid)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' A node in exceptions is skipped together with its whole subtree, because the recursion sits
    ''' inside the test. Elsewhere, shadow entries from this palette are reset to 0 and their
    ''' palette ID is cleared.
    ''' </summary>
    Public Sub clearPaletteData(exceptions As List(Of Group), paletteID As Guid)
        SyncLock syncObject
            If Not exceptions.Contains(Me) Then
                For x = 0 To shadowData.getAttributeCount - 1
                    If paletteID = shadowData.getAttributeByIndex(x).paletteID Then
                        shadowData.getAttributeByIndex(x).paletteID = Guid.Empty
                        shadowData.getAttributeByIndex(x).setValue(0)
                    End If
                Next

                For Each grp In groups
                    grp.clearPaletteData(exceptions, paletteID)
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Turns shadow values into overrides. Entries with track set, or with shadowTrack set at the
    ''' starting node only, become owned overrides that also overwrite the children. Palette IDs are
    ''' copied by index, which relies on Override and shadowData sharing one type list, as
    ''' updateAttributes and setProfile guarantee.
    ''' </summary>
    Public Sub setOverrideFromShadows(Optional original As Boolean = True)
        SyncLock syncObject
            With shadowData
                For x = 0 To .getAttributeCount - 1

                    If .getAttributeByIndex(x).track Or (original And .getAttributeByIndex(x).shadowTrack) Then
                        setOverrideValue(.getAttributeByIndex(x).type, .getAttributeByIndex(x).value, True)
                    End If

                    If .getAttributeByIndex(x).shadowTrack Then
                        Override.getAttributeByIndex(x).paletteID = .getAttributeByIndex(x).paletteID
                    End If

                Next
            End With

            For Each grp In groups
                grp.setOverrideFromShadows(False)
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' One pending change for a single leaf: the leaf, the node whose shadow entry produced it, the
    ''' attribute type, the target value and the palette it came from.
    ''' </summary>
    Structure transitionData
        Dim grp As Group
        Dim parent As Group
        Dim attribute As Integer
        Dim value As Integer
        Dim paletteID As Guid
    End Structure

    ''' <summary>
    ''' Works like setOverrideFromShadows but records changes instead of applying them, adding one
    ''' transitionData per leaf under this node for each qualifying shadow entry. This node's
    ''' records come before its children's, so a leaf covered at several levels gets several
    ''' records, with deeper nodes' records last.
    ''' </summary>
    Public Sub setTransitionsFromShadows(transitionList As List(Of transitionData), Optional original As Boolean = True)
        SyncLock syncObject
            With shadowData
                For x = 0 To .getAttributeCount - 1

                    If .getAttributeByIndex(x).track Or (original And .getAttributeByIndex(x).shadowTrack) Then
                        Dim bList As New List(Of Group)
                        getBottomMostChildren(bList)

                        For Each grp In bList
                            Dim n As New transitionData
                            n.grp = grp
                            n.parent = Me
                            n.attribute = .getAttributeByIndex(x).type
                            n.value = .getAttributeByIndex(x).value
                            n.paletteID = .getAttributeByIndex(x).paletteID

                            transitionList.Add(n)
                        Next

                    End If

                    If .getAttributeByIndex(x).shadowTrack Then
                        Override.getAttributeByIndex(x).paletteID = .getAttributeByIndex(x).paletteID
                    End If

                Next
            End With

            For Each grp In groups
                grp.setTransitionsFromShadows(transitionList, False)
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes the shadow value, shadowTrack and palette ID at this node and every descendant. The
    ''' track flag is set only at the node where the call started.
    ''' </summary>
    Public Sub setPaletteShadowVal(attr As Integer, val As Integer, palID As Guid, Optional original As Boolean = True)
        SyncLock syncObject
            shadowData.getAttribute(attr).setValue(val)
            If original Then
                shadowData.getAttribute(attr).track = True
            End If
            shadowData.getAttribute(attr).shadowTrack = True
            shadowData.getAttribute(attr).paletteID = palID

            For Each grp In groups
                grp.setPaletteShadowVal(attr, val, palID, False)
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns -1 when no palette shadow has been written for the type, otherwise the stored shadow
    ''' value.
    ''' </summary>
    Public Function getPaletteShadowValue(attr As Integer) As Integer
        SyncLock syncObject
            If shadowData.getAttribute(attr).shadowTrack Then
                Return shadowData.getAttribute(attr).value
            Else
                Return -1
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' True when the ID is this node's own or any ancestor's, found by walking Parent links to the
    ''' root.
    ''' </summary>
    Public Function isChildOf(idVal As Guid) As Boolean
        If idVal = getID() Then
            Return True
        ElseIf Not IsNothing(Parent) Then
            Return Parent.isChildOf(idVal)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' ORs the track flags of every owned Override entry in the subtree into attr. It only sets
    ''' flags and never clears one.
    ''' </summary>
    Public Sub getAllTrackedAttributes(attr As AttributeList)
        SyncLock syncObject
            With Override
                For x = 0 To .getAttributeCount - 1
                    If .getAttributeByIndex(x).track Then
                        attr.getAttribute(.getAttributeByIndex(x).type).track = True
                    End If
                Next
            End With

            For Each grp In groups
                grp.getAllTrackedAttributes(attr)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a new list, so callers may change it without affecting this node.
    ''' </summary>
    Public Function getPalettes() As List(Of Guid)
        Dim lst As New List(Of Guid)
        SyncLock syncObject
            For x = 0 To palettes.Count - 1
                lst.Add(palettes.Item(x))
            Next
        End SyncLock
        Return lst
    End Function

    ''' <summary>
    ''' Empties the palette list and clears palette IDs in shadow and Override entries. The children
    ''' are visited after the lock is released, but each of them takes it again.
    ''' </summary>
    Public Sub clearPalettes()
        SyncLock syncObject
            palettes.Clear()
            For x = 0 To shadowData.getAttributeCount - 1
                shadowData.getAttributeByIndex(x).paletteID = Guid.Empty
                Override.getAttributeByIndex(x).paletteID = Guid.Empty
            Next
        End SyncLock

        For x = 0 To groups.Count - 1
            groups.Item(x).clearPalettes()
        Next
    End Sub

    ''' <summary>
    ''' Without a profile, returns this node's live Intensity. With a profile, returns the profile's
    ''' value capped at 65535, so 70000 comes back as 65535. A profile without Intensity reads as
    ''' 65535.
    ''' </summary>
    Public Function getIntensity() As Integer
        SyncLock syncObject
            Dim r As Integer
            If IsNothing(instrumentProfile) Then
                r = Attributes.getAttribute(AttributeRegistry.getIndex("Intensity")).value
            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Intensity")) Then
                    Dim i = instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Intensity")).value
                    If i > 65535 Then i = 65535
                    r = i
                Else
                    r = 65535
                End If
            End If
            Return r
        End SyncLock
    End Function

    ''' <summary>
    ''' A profile is checked only for Color Red before all three channels are read from it. A
    ''' profile without Color Red reports white.
    ''' </summary>
    Public Function getColor() As Color
        SyncLock syncObject
            Dim r As Color
            If IsNothing(instrumentProfile) Then
                r = Color.FromArgb(toInt8(Attributes.getAttribute(AttributeRegistry.getIndex("Color Red")).value), toInt8(Attributes.getAttribute(AttributeRegistry.getIndex("Color Green")).value), toInt8(Attributes.getAttribute(AttributeRegistry.getIndex("Color Blue")).value))
            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Color Red")) Then
                    r = Color.FromArgb(toInt8(instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Color Red")).value), toInt8(instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Color Green")).value), toInt8(instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Color Blue")).value))
                Else
                    r = Color.FromArgb(&HFF, &HFF, &HFF)
                End If
            End If
            Return r
        End SyncLock
    End Function

    ''' <summary>
    ''' Same lookup pattern as getIntensity, with no cap: a profile lacking Focus reads as 0.
    ''' </summary>
    Public Function getFocus() As Integer
        SyncLock syncObject
            Dim r As Integer
            If IsNothing(instrumentProfile) Then
                r = Attributes.getAttribute(AttributeRegistry.getIndex("Focus")).value
            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Focus")) Then
                    r = instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Focus")).value
                Else
                    r = 0
                End If
            End If
            Return r
        End SyncLock
    End Function

    ''' <summary>
    ''' A profile without Tilt reports 32767, the same value the constructor sets.
    ''' </summary>
    Public Function getTilt() As Integer
        SyncLock syncObject
            Dim r As Integer
            If IsNothing(instrumentProfile) Then
                r = Attributes.getAttribute(AttributeRegistry.getIndex("Tilt")).value
            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Tilt")) Then
                    r = instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Tilt")).value
                Else
                    r = 32767
                End If
            End If
            Return r
        End SyncLock
    End Function

    ''' <summary>
    ''' A profile without Pan reports 32767, matching the constructor's default.
    ''' </summary>
    Public Function getPan() As Integer
        SyncLock syncObject
            Dim r As Integer
            If IsNothing(instrumentProfile) Then
                r = Attributes.getAttribute(AttributeRegistry.getIndex("Pan")).value
            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Pan")) Then
                    r = instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Pan")).value
                Else
                    r = 32767
                End If
            End If
            Return r
        End SyncLock
    End Function

    ''' <summary>
    ''' A profile lacking Beam reads as 0.
    ''' </summary>
    Public Function getBeam() As Integer
        SyncLock syncObject
            Dim r As Integer
            If IsNothing(instrumentProfile) Then
                r = Attributes.getAttribute(AttributeRegistry.getIndex("Beam")).value
            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Beam")) Then
                    r = instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Beam")).value
                Else
                    r = 0
                End If
            End If
            Return r
        End SyncLock
    End Function

    ''' <summary>
    ''' Finds the target anywhere in this subtree, this node included, and applies only the tracked
    ''' entries of attribs. track is passed as original, so by default the target stores the values
    ''' without recording tracking, while its children and profiles still receive them.
    ''' </summary>
    Public Sub setAttributesByID(attribs As AttributeList, findId As Guid, Optional track As Boolean = False)
        SyncLock syncObject
            Dim res As Group = findByID(findId)
            If Not IsNothing(res) Then
                For x = 0 To attribs.getAttributeCount - 1
                    If attribs.getAttributeByIndex(x).track Then
                        res.setSingleAttribute(attribs.getAttributeByIndex(x).type, attribs.getAttributeByIndex(x).value, track)
                    End If
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Entries that are tracked or override-enabled become owned overrides on the target, together
    ''' with their palette IDs. With clearKeyframes set, keyframes are cleared by index x on the
    ''' target's Override, so attribs must list types in the target's order. The search runs before
    ''' the lock is taken.
    ''' </summary>
    Public Sub setOverridesByID(attribs As AttributeList, findId As Guid, clearKeyframes As Boolean)
        Dim res As Group = findByID(findId)
        SyncLock syncObject
            If Not IsNothing(res) Then
                For x = 0 To attribs.getAttributeCount - 1
                    If attribs.getAttributeByIndex(x).track Or attribs.getAttributeByIndex(x).overrideEnabled Then
                        If clearKeyframes Then
                            res.Override.getAttributeByIndex(x).values.Clear()
                        End If
                        res.setOverrideValue(attribs.getAttributeByIndex(x).type, attribs.getAttributeByIndex(x).value, original:=True, paletteID:=attribs.getAttributeByIndex(x).paletteID)
                    End If
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' An enabled override wins; otherwise the live value is returned.
    ''' </summary>
    Public Function getOutputValue(ByVal attr As Integer) As Integer
        SyncLock syncObject
            If Override.getAttribute(attr).overrideEnabled Then
                Return Override.getAttribute(attr).value
            Else
                Return getSingleAttribute(attr)
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Per-node crossfade scratch. Children read their parent's lists while fading, so a parent
    ''' must finish its own pass before its children run, as crossfadeGroups does.
    ''' </summary>
    Public crossFadeA As New AttributeList(New List(Of Integer))
    Public crossFadeB As New AttributeList(New List(Of Integer))


    ''' <summary>
    ''' For each handled type, takes the start value from this node's tracked A entry or else the
    ''' parent's faded A. The target comes from a tracked or palette-bearing B entry, else the
    ''' parent's tracked B. With no target, the start value is kept. factor below 1 blends as a
    ''' minus (a minus b) times factor, so 10000 to 30000 at 0.25 gives 15000; factor 1 or more
    ''' yields b exactly.
    ''' </summary>
    Public Sub crossfadeGroups(lstA As List(Of GroupData), lstB As List(Of GroupData), factor As Double, cueTime As Double, Optional shadow As Boolean = False)
        crossFadeA.Clear()
        crossFadeB.Clear()

        Dim a As AttributeList = Nothing
        Dim b As AttributeList = Nothing

        ' Only the first entry carrying this node's id is used from each list.
        For x = 0 To lstA.Count - 1
            If lstA(x).groupID = id Then
                a = lstA(x).attributes
                Exit For
            End If
        Next

        For x = 0 To lstB.Count - 1
            If lstB(x).groupID = id Then
                b = lstB(x).attributes
                Exit For
            End If
        Next

        Dim cA As AttributeData = Nothing
        Dim cB As AttributeData = Nothing
        Dim fA As AttributeData = Nothing
        Dim fB As AttributeData = Nothing
        SyncLock syncObject
            For x As Integer = 0 To typeList.Count - 1

                If Not IsNothing(a) Then
                    cA = a.getAttribute(typeList(x))
                End If

                If Not IsNothing(b) Then
                    cB = b.getAttribute(typeList(x))
                End If

                fA = crossFadeA.getAttribute(typeList(x))
                fB = crossFadeB.getAttribute(typeList(x))

                ' Types the profile does not support are skipped entirely, leaving their live and
                ' shadow values untouched.
                If IsNothing(instrumentProfile) OrElse instrumentProfile.Attributes.containsAttribute(typeList(x)) Then

                    If Not IsNothing(a) AndAlso cA.track Then
                        fA.track = True
                        fA.setValue(cA.getValueAtTime(cueTime))
                    ElseIf Not IsNothing(Parent) Then
                        fA.setValue(Parent.crossFadeA.getAttribute(typeList(x)).getValueAtTime(cueTime))
                    End If

                    Dim bail As Boolean = False
                    If Not IsNothing(b) AndAlso (cB.track Or cB.paletteID <> Guid.Empty) Then
                        fB.track = True

                        If (cB.paletteID <> Guid.Empty) And shadow = True Then
                            fB.setValue(cB.getValueAtTime(cueTime))
                        Else
                            fB.setValue(cB.getValueAtTime(cueTime))
                        End If

                        fB.paletteID = cB.paletteID
                    ElseIf Not IsNothing(Parent) Then
                        If Parent.crossFadeB.getAttribute(typeList(x)).track Then
                            fB.setValue(Parent.crossFadeB.getAttribute(typeList(x)).getValueAtTime(cueTime))
                            fB.track = True
                        Else
                            ' Nothing to fade toward at this level or above, so the start value
                            ' and its track flag are written instead.
                            bail = True
                        End If
                    End If

                    If Not bail Then
                        Dim aval As Integer = fA.getValueAtTime(cueTime)
                        Dim bval As Integer = fB.getValueAtTime(cueTime)

                        Dim result As Integer

                        If factor < 1 Then
                            ' CInt rounds half to even, so a blended 0.5 becomes 0 and 1.5 becomes
                            ' 2.
                            result = CInt(aval - ((aval - bval) * factor))
                        Else
                            result = bval
                        End If

                        If Not shadow Then
                            Attributes.getAttribute(typeList(x)).setValue(result)
                            Attributes.getAttribute(typeList(x)).track = fB.track
                        Else
                            shadowData.getAttribute(typeList(x)).setValue(result)
                            shadowData.getAttribute(typeList(x)).track = fB.track
                        End If
                    Else
                        If Not shadow Then
                            Attributes.getAttribute(typeList(x)).setValue(fA.getValueAtTime(cueTime))
                            Attributes.getAttribute(typeList(x)).track = fA.track
                        Else
                            shadowData.getAttribute(typeList(x)).setValue(fA.getValueAtTime(cueTime))
                            shadowData.getAttribute(typeList(x)).track = fA.track
                        End If
                    End If

                    ' Only live fades reach the profile; shadow fades stay in shadowData.
                    If Not IsNothing(instrumentProfile) And Not shadow Then
                        instrumentProfile.setAttribute(typeList(x), Attributes.getAttribute(typeList(x)).getValueAtTime(cueTime))
                    End If

                End If


            Next
        End SyncLock

        ' Children run after this node's loop has filled crossFadeA and crossFadeB, which they
        ' read as their parent's values.
        For x = 0 To groups.Count - 1
            groups(x).crossfadeGroups(lstA, lstB, factor, cueTime, shadow)
        Next
    End Sub

    ''' <summary>
    ''' Sets this node's entry when it has the type, then updates each child that does not own the
    ''' attribute, or every child when OverrideChildren is True. Children get original False. The
    ''' child's track flag is read from a Clone of its Override list.
    ''' </summary>
    Public Sub setOverrideValue(attr As Integer, val As Integer, Optional original As Boolean = True, Optional OverrideChildren As Boolean = True, Optional paletteID As Guid = Nothing)
        SyncLock syncObject
            If Override.containsAttribute(attr) Then
                setOverrideReference(Override.getAttribute(attr), val, original, False, paletteID)
            End If

            For x = 0 To groups.Count - 1
                If Not groups.Item(x).getOverrideData.getAttribute(attr).track Or OverrideChildren Then
                    groups.Item(x).setOverrideValue(attr, val, False, OverrideChildren, paletteID)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every call drops the entry's keyframes, enables the override and overwrites paletteID, using
    ''' the default Guid when none is passed. An original call takes ownership, counting it once:
    ''' the first Intensity override moves the count from 0 to 1, and a repeat leaves it at 1. A
    ''' non-original call releases ownership the entry had.
    ''' </summary>
    Private Sub setOverrideReference(ByRef attr As AttributeData, value As Integer, original As Boolean, shadow As Boolean, Optional p As Guid = Nothing)
        SyncLock syncObject
            attr.values.Clear()
            If original And Not shadow Then
                attr.setValue(value)
                If Not attr.track = True Or overridenAttributes = 0 Then
                    overridenAttributes += 1
                End If
                attr.track = True
            ElseIf original = False Then
                If attr.track Then
                    attr.track = False
                    overridenAttributes -= 1
                End If
            End If
            attr.paletteID = p
            attr.setValue(value)
            attr.overrideEnabled = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Re-applies each override this node owns without overwriting children that own their own,
    ''' then recurses top-down, so deeper owners re-apply after their ancestors and keep their
    ''' values.
    ''' </summary>
    Public Sub RecalculateOverrides()
        SyncLock syncObject
            For x = 0 To Override.getAttributeCount - 1
                If Override.getAttributeByIndex(x).track Then
                    setOverrideValue(Override.getAttributeByIndex(x).type, Override.getAttributeByIndex(x).value, OverrideChildren:=False)
                End If
            Next

            For Each grp In groups
                grp.RecalculateOverrides()
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Releases ownership of the attribute here and in every descendant. Only leaves also turn
    ''' overrideEnabled off, and bypassOverride only matters when the called node is itself a leaf,
    ''' because recursion passes False.
    ''' </summary>
    Public Sub clearOverrideTrack(attr As Integer, Optional bypassOverride As Boolean = False)
        SyncLock syncObject
            If Override.getAttribute(attr).track Then
                overridenAttributes -= 1
                Override.getAttribute(attr).track = False
            End If
            If groups.Count = 0 Then
                Override.getAttribute(attr).track = False
                If Not bypassOverride Then Override.getAttribute(attr).overrideEnabled = False
            End If
            For x = 0 To groups.Count - 1
                groups.Item(x).clearOverrideTrack(attr, False)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when this node or any descendant owns at least one override.
    ''' </summary>
    Public Function containsOverriden() As Boolean
        SyncLock syncObject
            If overridenAttributes > 0 Then
                Return True
            Else
                For x = 0 To groups.Count - 1
                    If groups.Item(x).containsOverriden Then
                        Return True
                    End If
                Next
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' The starting call returns at once when nothing in the subtree owns an override. Otherwise
    ''' every entry is disabled, owned ones also lose ownership and keyframes, the counter is forced
    ''' to zero, and children are cleared with original False so they never take that shortcut.
    ''' </summary>
    Public Sub clearOverrides(Optional original As Boolean = True)
        SyncLock syncObject
            If original = True Then
                If containsOverriden() = False Then
                    Return
                End If
            End If

            For x = 0 To Override.getAttributeCount - 1
                If Override.getAttributeByIndex(x).track Then
                    overridenAttributes -= 1
                    Override.getAttributeByIndex(x).track = False
                    Override.getAttributeByIndex(x).values.Clear()
                End If
                Override.getAttributeByIndex(x).overrideEnabled = False
            Next
            overridenAttributes = 0

            For x = 0 To groups.Count - 1
                groups.Item(x).clearOverrides(False)
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Disables the attribute here and descends only into children that do not own it, so a child's
    ''' own override of the same type stays active, along with its subtree.
    ''' </summary>
    Public Sub clearOverrideValue(ByVal attr As Integer, Optional original As Boolean = True)
        SyncLock syncObject
            If original = True Then
                If containsOverriden() = False Then
                    Return
                End If
            End If

            If Override.getAttribute(attr).track Then
                overridenAttributes -= 1
                Override.getAttribute(attr).track = False
            End If
            Override.getAttribute(attr).overrideEnabled = False
            For x = 0 To groups.Count - 1
                If groups.Item(x).getOverrideData.getAttribute(attr).track = False Then
                    groups.Item(x).clearOverrideValue(attr, False)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Collects leaves in depth-first order; called on a leaf, it adds only itself.
    ''' </summary>
    Public Sub getBottomMostChildren(lst As List(Of Group))
        SyncLock syncObject
            If groups.Count = 0 Then
                lst.Add(Me)
            Else
                For x = 0 To groups.Count - 1
                    groups(x).getBottomMostChildren(lst)
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The effect lookup happens before the lock, and only for a leaf with an effect container. A
    ''' leaf with a profile receives its Override list, its effect modifier (or a cleared modifier
    ''' when none or empty), and its submaster levels.
    ''' </summary>
    Public Sub preOutput()
        Dim effect As effectAttributes = Nothing
        If getChildCount() = 0 AndAlso Not IsNothing(Effects) Then
            effect = Effects.getEffectModifier(id)
        End If

        SyncLock syncObject
            If groups.Count = 0 Then
                If Not IsNothing(instrumentProfile) Then
                    instrumentProfile.setOverride(Override)

                    If Not IsNothing(effect) AndAlso effect.getAttributeCount > 0 Then
                        instrumentProfile.setModifier(effect)
                    Else
                        instrumentProfile.clearModifier()
                    End If

                    instrumentProfile.setSubmasters(submasterValues)
                End If
            Else
                For x = 0 To groups.Count - 1
                    groups.Item(x).preOutput()
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Leaves with a profile emit unless held; inner nodes only recurse.
    ''' </summary>
    Public Sub outputDMX()
        SyncLock syncObject
            If groups.Count = 0 Then
                If Not IsNothing(instrumentProfile) AndAlso Not holdGroup Then
                    instrumentProfile.outputDMX()
                End If
            Else
                For x = 0 To groups.Count - 1
                    groups.Item(x).outputDMX()
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies tracked entries as non-original shadow sets, so only leaves beneath the target store
    ''' them, marked tracked, in shadowData. No profile receives them.
    ''' </summary>
    Public Sub setShadowsByID(attribs As AttributeList, findId As Guid)
        Dim res As Group = findByID(findId)
        SyncLock syncObject
            If Not IsNothing(res) Then
                For x = 0 To attribs.getAttributeCount - 1
                    If attribs.getAttributeByIndex(x).track Then
                        res.setSingleAttribute(attribs.getAttributeByIndex(x).type, attribs.getAttributeByIndex(x).value, False, True)
                    End If
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A node counts as active while it owns overrides or holds palettes. Neither is read under the
    ''' lock.
    ''' </summary>
    Public Function isIgnored() As Boolean
        If overridenAttributes > 0 Or palettes.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function isHold() As Boolean
        Return holdGroup
    End Function

    ''' <summary>
    ''' Returns the union of types in this subtree, in first-seen order with parents first and no
    ''' duplicates. Own types 1 and 2 with children holding 2, 3 and 4 give 1, 2, 3, 4.
    ''' </summary>
    Public Function getTypeList() As List(Of Integer)
        Dim lst As New List(Of Integer)
        getTypeListRecursive(lst)
        Return lst
    End Function

    Private Sub getTypeListRecursive(lst As List(Of Integer))
        SyncLock syncObject
            For i = 0 To typeList.Count - 1
                If Not lst.Contains(typeList(i)) Then
                    lst.Add(typeList(i))
                End If
            Next

            For Each g In groups
                g.getTypeListRecursive(lst)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Matches by ID, so the node itself counts, and so does any descendant with an equal ID.
    ''' </summary>
    Public Function containsChild(g As Group) As Boolean
        If id = g.getID() Then
            Return True
        Else
            SyncLock syncObject
                For Each gp In groups
                    If gp.containsChild(g) Then
                        Return True
                    End If
                Next
            End SyncLock
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sets its own flag before taking the lock, then pushes it to every descendant.
    ''' </summary>
    Public Sub setHold(ByVal b As Boolean)
        holdGroup = b
        SyncLock syncObject
            For Each grp In groups
                grp.setHold(b)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pre-order depth-first search that returns the first node with the ID, or Nothing. It takes
    ''' no lock.
    ''' </summary>
    Public Function findByID(findId As Guid) As Group
        If id = findId Then
            Return Me
        Else
            For x = 0 To groups.Count - 1
                Dim r As Group = groups(x).findByID(findId)
                If Not IsNothing(r) Then
                    Return r
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Without a profile, resets to full white (65535 per channel), Pan and Tilt 32767, and tracked
    ''' Intensity. With a profile, copies defaults by index, which relies on Attributes and defaults
    ''' listing types in the same order. Children are reset after the lock is released.
    ''' </summary>
    Public Sub clearAttributes()
        SyncLock syncObject
            Attributes.Clear()
            If Not IsNothing(instrumentProfile) Then
                For x = 0 To instrumentProfile.defaults.getAttributeCount - 1
                    Attributes.getAttributeByIndex(x).setValue(instrumentProfile.defaults.getAttributeByIndex(x).value)
                Next
            Else
                Attributes.getAttribute(AttributeRegistry.getIndex("Color Red")).setValue(65535)
                Attributes.getAttribute(AttributeRegistry.getIndex("Color Green")).setValue(65535)
                Attributes.getAttribute(AttributeRegistry.getIndex("Color Blue")).setValue(65535)
                Attributes.getAttribute(AttributeRegistry.getIndex("Tilt")).setValue(32767)
                Attributes.getAttribute(AttributeRegistry.getIndex("Pan")).setValue(32767)
                Attributes.getAttribute(AttributeRegistry.getIndex("Intensity")).track = True
            End If
        End SyncLock
        For x = 0 To groups.Count - 1
            groups.Item(x).clearAttributes()
        Next
    End Sub

    ''' <summary>
    ''' Applies the same defaults as clearAttributes to trackingData, recursing inside the lock.
    ''' </summary>
    Public Sub clearTracking()
        SyncLock syncObject
            ignoreGroup = True
            trackingData.Clear()
            If Not IsNothing(instrumentProfile) Then
                For x = 0 To instrumentProfile.defaults.getAttributeCount - 1
                    trackingData.getAttributeByIndex(x).setValue(instrumentProfile.defaults.getAttributeByIndex(x).value)
                Next
            Else
                trackingData.getAttribute(AttributeRegistry.getIndex("Color Red")).setValue(65535)
                trackingData.getAttribute(AttributeRegistry.getIndex("Color Green")).setValue(65535)
                trackingData.getAttribute(AttributeRegistry.getIndex("Color Blue")).setValue(65535)
                trackingData.getAttribute(AttributeRegistry.getIndex("Tilt")).setValue(32767)
                trackingData.getAttribute(AttributeRegistry.getIndex("Pan")).setValue(32767)
                trackingData.getAttribute(AttributeRegistry.getIndex("Intensity")).track = True
            End If
            For x = 0 To groups.Count - 1
                groups.Item(x).clearTracking()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The node must have a parent; at the root Parent is Nothing and the call throws. removeChild
    ''' marks the profile as disposing and addChild clears that mark again. Both type rebuilds are
    ''' required because addChild and removeChild leave list shapes alone, and each rebuild discards
    ''' stored values.
    ''' </summary>
    Public Sub moveToGroup(g As Group)
        Parent.removeChild(Me)
        Parent.updateAttributes()

        g.addChild(Me)
        updateAttributes()
    End Sub

    ''' <summary>
    ''' shadow chooses between the live and shadow lists, and track marks the restored entries. In
    ''' shadow mode without a profile, every shadow entry ends up tracked whatever track says. An
    ''' exception from a child is caught and stops the loop at that child.
    ''' </summary>
    Public Sub setToDefault(shadow As Boolean, track As Boolean)
        SyncLock syncObject
            If Not shadow Then
                Attributes.Clear()
                If Not IsNothing(instrumentProfile) Then
                    For x = 0 To instrumentProfile.defaults.getAttributeCount - 1
                        Attributes.getAttributeByIndex(x).setValue(instrumentProfile.defaults.getAttributeByIndex(x).value)

                        If track Then Attributes.getAttributeByIndex(x).track = True
                    Next
                Else
                    Attributes.getAttribute(AttributeRegistry.getIndex("Color Red")).setValue(65535)
                    Attributes.getAttribute(AttributeRegistry.getIndex("Color Green")).setValue(65535)
                    Attributes.getAttribute(AttributeRegistry.getIndex("Color Blue")).setValue(65535)
                    Attributes.getAttribute(AttributeRegistry.getIndex("Tilt")).setValue(32767)
                    Attributes.getAttribute(AttributeRegistry.getIndex("Pan")).setValue(32767)
                    Attributes.getAttribute(AttributeRegistry.getIndex("Intensity")).track = True
                End If
            Else
                shadowData.Clear()
                If Not IsNothing(instrumentProfile) Then
                    For x = 0 To instrumentProfile.defaults.getAttributeCount - 1
                        shadowData.getAttributeByIndex(x).setValue(instrumentProfile.defaults.getAttributeByIndex(x).value)
                        If track Then shadowData.getAttributeByIndex(x).track = True
                    Next
                Else
                    shadowData.getAttribute(AttributeRegistry.getIndex("Color Red")).setValue(65535)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Color Green")).setValue(65535)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Color Blue")).setValue(65535)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Tilt")).setValue(32767)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Pan")).setValue(32767)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Intensity")).track = True

                    For x = 0 To shadowData.getAttributeCount - 1
                        shadowData.getAttributeByIndex(x).track = True
                    Next
                End If
            End If
            Try
                For x = 0 To groups.Count - 1
                    groups(x).setToDefault(shadow, track)
                Next
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Passes on the bound thread or when no thread is bound.
    ''' </summary>
    Public Function isThreadValid() As Boolean
        If Threading.Thread.CurrentThread.ManagedThreadId = threadLock Or threadLock = -1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resets shadow values to profile defaults, or to white with centred Pan and Tilt, and clears
    ''' palette IDs under a profile. Children are reset after the lock is released.
    ''' </summary>
    Public Sub clearShadows()
        SyncLock syncObject
            shadowData.Clear()
            If Not IsNothing(instrumentProfile) Then
                For x = 0 To instrumentProfile.defaults.getAttributeCount - 1
                    shadowData.getAttributeByIndex(x).setValue(instrumentProfile.defaults.getAttributeByIndex(x).value)
                    shadowData.getAttributeByIndex(x).paletteID = Guid.Empty
                Next
            Else
                shadowData.getAttribute(AttributeRegistry.getIndex("Color Red")).setValue(65535)
                shadowData.getAttribute(AttributeRegistry.getIndex("Color Green")).setValue(65535)
                shadowData.getAttribute(AttributeRegistry.getIndex("Color Blue")).setValue(65535)
                shadowData.getAttribute(AttributeRegistry.getIndex("Tilt")).setValue(32767)
                shadowData.getAttribute(AttributeRegistry.getIndex("Pan")).setValue(32767)
            End If
        End SyncLock
        For x = 0 To groups.Count - 1
            groups.Item(x).clearShadows()
        Next
    End Sub

    ''' <summary>
    ''' Replaces every attribute list with a new one built from the subtree's type union, so earlier
    ''' values are not carried over. It then rebuilds the parent, so the change widens each ancestor
    ''' up to the root. No lock is taken.
    ''' </summary>
    Public Sub updateAttributes()
        Dim lst As List(Of Integer) = getTypeList()

        Attributes = New AttributeList(lst)
        trackingData = New AttributeList(lst)
        shadowData = New AttributeList(lst)
        ShadowOut = New AttributeList(lst)
        Override = New AttributeList(lst)
        crossFadeA = New AttributeList(lst)
        crossFadeB = New AttributeList(lst)

        typeList.Clear()
        For x = 0 To lst.Count - 1
            typeList.Add(lst(x))
        Next

        If Not IsNothing(Parent) Then Parent.updateAttributes()
    End Sub

    ''' <summary>
    ''' The old profile gets disposing set and one more output. Overrides, tracking and live values
    ''' are cleared on the old lists before the new profile replaces them. Defaults are copied by
    ''' type, the parent is rebuilt, and every value is pushed into the new profile. Passing Nothing
    ''' throws at bDisposing.
    ''' </summary>
    Public Sub setProfile(ByVal value As Profile)
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) Then
                instrumentProfile.bDisposing = True
                outputDMX()
            End If

            clearOverrides()
            clearTracking()
            clearAttributes()

            instrumentProfile = value
            instrumentProfile.bDisposing = False

            Attributes = New AttributeList(instrumentProfile.typeList)
            trackingData = New AttributeList(instrumentProfile.typeList)
            shadowData = New AttributeList(instrumentProfile.typeList)
            ShadowOut = New AttributeList(instrumentProfile.typeList)
            Override = New AttributeList(instrumentProfile.typeList)
            crossFadeA = New AttributeList(instrumentProfile.typeList)
            crossFadeB = New AttributeList(instrumentProfile.typeList)

            typeList.Clear()
            For x = 0 To instrumentProfile.typeList.Count - 1
                typeList.Add(instrumentProfile.typeList(x))
            Next

            For x = 0 To value.defaults.getAttributeCount - 1
                Attributes.getAttribute(value.defaults.getAttributeByIndex(x).type).setValue(value.defaults.getAttributeByIndex(x).value)
            Next

            If Not IsNothing(Parent) Then
                Parent.updateAttributes()
            End If

            If Not IsNothing(instrumentProfile) Then
                For x = 0 To Attributes.getAttributeCount - 1
                    instrumentProfile.setAttribute(Attributes.getAttributeByIndex(x).type, Attributes.getAttributeByIndex(x).value)
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds every profile in the subtree whose path equals prf.
    ''' </summary>
    Public Sub reloadProfile(ByVal prf As String)
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) AndAlso instrumentProfile.getPath() = prf Then
                changeProfile(prf)
            End If
            For Each grp In groups
                grp.reloadProfile(prf)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds a new Profile on the same DMX output from prf and carries over addresses, pan and
    ''' tilt inversion and patch state before installing it. It does nothing when no profile is set.
    ''' </summary>
    Public Sub changeProfile(ByVal prf As String)
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) Then
                Dim tmp = New Profile(instrumentProfile.dmxOut, prf)
                tmp.setAddressList(instrumentProfile.getAddressList())
                tmp.invertPan = instrumentProfile.invertPan
                tmp.invertTilt = instrumentProfile.invertTilt
                tmp.isPatched = instrumentProfile.isPatched
                setProfile(tmp)
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Parent is assigned before setProfile so the new child's profile can widen this node's types
    ''' through updateAttributes. Afterwards this node's own live values are pushed into its
    ''' profile, when it has one.
    ''' </summary>
    Public Sub addChild(name As String, Optional prf As Profile = Nothing)
        SyncLock syncObject
            Dim tmp As New Group(name, Effects)
            tmp.Parent = Me
            groups.Add(tmp)

            tmp.clearAttributes()
            If Not IsNothing(prf) Then tmp.setProfile(prf)
            If Not IsNothing(instrumentProfile) Then instrumentProfile.setAttributes(Attributes)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Attaches an existing node and clears its profile's disposing flag, re-enabling output after
    ''' a removeChild. The caller must run updateAttributes, as moveToGroup does.
    ''' </summary>
    Public Sub addChild(ByVal g As Group)
        SyncLock syncObject
            g.Parent = Me
            If Not g.instrumentProfile Is Nothing Then g.instrumentProfile.bDisposing = False
            groups.Add(g)
        End SyncLock
    End Sub

    ''' <summary>
    ''' index must lie from 0 to Count. The new child has no profile and this node's type lists are
    ''' not rebuilt.
    ''' </summary>
    Public Sub insertChild(ByVal name As String, ByVal index As Integer)
        SyncLock syncObject
            Dim grp As New Group(name, Effects)
            grp.Parent = Me
            groups.Insert(index, grp)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Children named in idList come first, in that order, followed by the rest in their current
    ''' order; IDs matching no child are ignored.
    ''' </summary>
    Public Sub reorderChildren(idList As List(Of Guid))
        SyncLock syncObject
            Dim n As New List(Of Group)
            For Each i In idList
                For Each g In groups
                    If g.id = i Then
                        n.Add(g)
                    End If
                Next
            Next

            For Each g In groups
                If Not n.Contains(g) Then
                    n.Add(g)
                End If
            Next
            groups = n
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only the removed child's own profile is marked and flushed; its descendants are detached
    ''' with it untouched.
    ''' </summary>
    Public Sub removeChild(ByVal index As Integer)
        SyncLock syncObject
            groups.Item(index).clearProfileData()
            groups.RemoveAt(index)
        End SyncLock
    End Sub

    Public Sub removeChild(ByVal g As Group)
        SyncLock syncObject
            g.clearProfileData()
            groups.Remove(g)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Works from the last child backwards and empties each child's subtree before clearing that
    ''' child's profile, so every descendant is flushed.
    ''' </summary>
    Public Sub removeChildren()
        SyncLock syncObject
            For x = groups.Count - 1 To 0 Step -1
                groups.Item(x).removeChildren()
                groups.Item(x).clearProfileData()
                groups.RemoveAt(x)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets bDisposing on the profile and makes one last outputDMX call while it is set.
    ''' </summary>
    Public Sub clearProfileData()
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) Then
                instrumentProfile.bDisposing = True
                instrumentProfile.outputDMX()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Finds itself in the parent by reference, flushes its profile and detaches. Its children
    ''' still point to it, so each removes itself from this node in turn, recursively. Called on a
    ''' root, only the children are removed.
    ''' </summary>
    Public Sub remove()
        If Not IsNothing(Parent) Then
            For x = Parent.getChildCount - 1 To 0 Step -1
                If Parent.getChild(x) Is Me Then
                    clearProfileData()
                    Parent.removeChild(x)
                    If groups.Count > 0 Then
                        For y = groups.Count - 1 To 0 Step -1
                            groups.Item(y).remove()
                        Next
                        Return
                    Else
                        Return
                    End If
                End If
            Next
        Else
            If groups.Count > 0 Then
                For x = groups.Count - 1 To 0 Step -1
                    groups.Item(x).remove()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flushes only the direct children's profiles before dropping them; grandchildren are not
    ''' flushed.
    ''' </summary>
    Public Sub clearChildren()
        SyncLock syncObject
            For x = 0 To groups.Count - 1
                groups.Item(x).clearProfileData()
            Next
            groups.Clear()
        End SyncLock
    End Sub

    Public Function getChildCount() As Integer
        SyncLock syncObject
            Return groups.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' A fixture matches when the universe is equal and the address falls within its channel span.
    ''' A start of 10 with 6 channels covers 10 to 15. Each address in the list is tested, this node
    ''' before its children, depth first.
    ''' </summary>
    Public Function findFixtureByDMX(universe As Integer, address As Integer) As Group
        SyncLock syncObject
            If instrumentProfile IsNot Nothing Then
                Dim addies As List(Of Output.UniverseAddress) = instrumentProfile.getAddressList()
                For Each u In addies
                    If ((u.Universe = universe AndAlso address >= u.Address) And (address <= (u.Address + (instrumentProfile.channelCount - 1)))) Then
                        Return Me
                    End If
                Next
            End If
            For Each g In groups
                Dim val As Group = g.findFixtureByDMX(universe, address)
                If Not IsNothing(val) Then
                    Return val
                End If
            Next
        End SyncLock
        Return Nothing
    End Function


End Class
