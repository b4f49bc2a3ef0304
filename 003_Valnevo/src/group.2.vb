' Models a tree of fixture groups that hold integer attribute values keyed by AttributeRegistry
' indexes. Setters, overrides, palettes and crossfades write at one node and recurse into its
' children, while only leaf nodes that own a profile pass values on to that profile and trigger
' its DMX output. Each node keeps parallel AttributeLists for base values, tracked values, shadow
' values, overrides and two crossfade buffers, all built from one type list by updateAttributes or
' setProfile, and index-based loops across these lists rely on that shared layout. A single Shared
' lock object guards every instance, and because SyncLock is re-entrant on the owning thread,
' recursion through the tree does not deadlock. preOutput loads overrides, effect modifiers and
' submasters into leaf profiles, and outputDMX then asks those profiles to send.
Imports System.Threading
Public Class group
    Private GroupName As String

    ''' <summary>
    ''' Base values read by getSingleAttribute, the getters and crossfadeGroups. Only leaves store
    ''' whole lists via setAttributes. Inner groups forward writes to their children.
    ''' </summary>
    Private Attributes As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Tracked values. setDataReference writes here only for the group that received the original
    ''' call, so a setter records its tracking once, at the node where it started.
    ''' </summary>
    Private trackingData As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Shadow layer, written by shadow setters, palettes and shadow crossfades. Attributes carry
    ''' track, shadowTrack and paletteID flags that decide how setOverrideFromShadows and
    ''' setTransitionsFromShadows apply them.
    ''' </summary>
    Private shadowData As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Type indexes this node holds: the profile's list on a profile leaf, otherwise the union over
    ''' the subtree. crossfadeGroups loops over it.
    ''' </summary>
    Private typeList As New List(Of Integer)
    ''' <summary>
    ''' When set, outputDMX skips this leaf's profile. setHold pushes the flag to the whole subtree.
    ''' </summary>
    Private holdGroup As Boolean = False
    Private ignoreGroup As Boolean = True
    Private groups As New List(Of group)
    ''' <summary>
    ''' Palette ids linked to this group, with no duplicates and the most recently added last.
    ''' addPalette drops any id that no leaf's Override still references.
    ''' </summary>
    Private palettes As New List(Of Guid)
    Private id As Guid
    ''' <summary>
    ''' Set by addChild and insertChild. getPath, isChildOf, updateAttributes and crossfadeGroups
    ''' walk or read upward through it, and it is Nothing at the root.
    ''' </summary>
    Private Parent As Valnevo.group
    Private instrumentProfile As profile
    ''' <summary>
    ''' Counter that setDataReference raises when an attribute becomes tracked. No shown code lowers
    ''' it.
    ''' </summary>
    Private trackedAttributes As Integer
    ''' <summary>
    ''' Count of tracked Override attributes on this node. containsOverriden and isIgnored test it
    ''' for greater than zero, and the override setters and clearers raise and lower it.
    ''' </summary>
    Private overridenAttributes As Integer
    Private Effects As effectContainer

    ''' <summary>
    ''' Override layer. overrideEnabled makes getOutputValue prefer it over Attributes, and
    ''' preOutput hands the whole list to the leaf profile.
    ''' </summary>
    Private Override As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Sixty-four submaster levels, filled with zeros in the constructor. setSubmaster indexes into
    ''' the list directly, so an index outside 0 to 63 throws.
    ''' </summary>
    Private submasterValues As New List(Of Integer)
    ''' <summary>
    ''' Shared across all instances, so every group in every tree serialises on this single monitor.
    ''' </summary>
    Private Shared syncObject As New Object
    ''' <summary>
    ''' Managed thread id, or -1 for none. isThreadValid accepts any thread while it is -1.
    ''' </summary>
    Private threadLock As Integer = -1
    ''' <summary>
    ''' Scratch list that getShadows refills and returns. Callers receive this same instance, so its
    ''' contents change on the next call.
    ''' </summary>
    Private ShadowOut As New AttributeList(New List(Of Integer))
    ''' <summary>
    ''' Per-attribute start (A) and target (B) values of the last crossfade pass. A child's
    ''' crossfadeGroups reads its parent's buffers when its own cue data lacks a value.
    ''' </summary>
    Public crossFadeA As New AttributeList(New List(Of Integer))
    Public crossFadeB As New AttributeList(New List(Of Integer))
    
    ''' <summary>
    ''' Effects must be assigned before anything else, because addChild hands it to every child.
    ''' Color.White sets each channel to 255 * 256 = 65280 and pan and tilt to 32767, all as
    ''' original calls that mark tracking.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal ef As effectContainer)
        MyBase.New()
        setName(name)
        Effects = ef
        setSingleAttribute(Color.White, True)
        setSingleAttribute(AttributeRegistry.getIndex("Pan"), 32767, True)
        setSingleAttribute(AttributeRegistry.getIndex("Tilt"), 32767, True)
        id = Guid.NewGuid()

        For i As Integer = 0 To 63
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
    ''' Joins ancestor names with a backslash, skipping an empty prefix. For example, a root named
    ''' "" with child "Stage" and grandchild "Left" yields "Stage\Left", and a root named "All"
    ''' would give "All\Stage\Left".
    ''' </summary>
    Public Function getPath() As String
        If Not IsNothing(Parent) Then
            Dim value As String = Parent.getPath()
            If value = "" Then
                Return GroupName
            Else
                Return value & "\" & GroupName
            End If
        Else
            Return getName()
        End If
    End Function

    ''' <summary>
    ''' Stamps the same thread id on the whole subtree, so isThreadValid gives the same answer at
    ''' every node.
    ''' </summary>
    Public Sub setThreadLock(ByVal val As Integer)
        threadLock = val
        SyncLock syncObject
            For Each g As group In groups
                g.setThreadLock(val)
            Next
        End SyncLock


    End Sub

    Public Sub setName(ByVal Name As String)
        GroupName = Name
    End Sub

    Public Function getProfile() As profile
        Return instrumentProfile
    End Function

    ''' <summary>
    ''' An index at or beyond Count returns Nothing. A negative index passes the Count test and
    ''' throws from the List indexer.
    ''' </summary>
    Public Function getChild(ByVal index As Integer) As group
        If groups.Count > index Then
            Return groups(index)
        Else
            Return Nothing
        End If
    End Function

    Public Function getParent() As group
        Return Parent
    End Function


    ''' <summary>
    ''' Returns a clone taken under the lock, so callers can read it without holding the lock and
    ''' their changes do not reach this group.
    ''' </summary>
    Public Function getOverrideData() As AttributeList
        SyncLock syncObject
            Return Override.Clone
        End SyncLock


    End Function


    Public Function getAttributeData() As AttributeList
        SyncLock syncObject
            Return Attributes.Clone()
        End SyncLock


    End Function

   
    ''' <summary>
    ''' One pending per-leaf change built by setTransitionsFromShadows. grp is the target leaf,
    ''' parent is the group whose shadow produced it, and paletteID links it to a palette or is
    ''' Guid.Empty.
    ''' </summary>
    Public Structure transitionData
        Dim grp As group
        Dim parent As group
        Dim attribute As Integer
        Dim value As Integer
        Dim paletteID As Guid
    End Structure


    ''' <summary>
    ''' Copies only shadow attributes whose track flag is set, so attributes with shadowTrack alone
    ''' are left out of the result.
    ''' </summary>
    Public Function getShadows() As AttributeList
        SyncLock syncObject
            ShadowOut.RemoveAllAttributes()
            For i As Integer = 0 To shadowData.getAttributeCount - 1
                If shadowData.getAttributeByIndex(i).track Then
                    ShadowOut.addAttribute(shadowData.getAttributeByIndex(i).type)
                    shadowData.getAttribute(shadowData.getAttributeByIndex(i).type).CopyTo(ShadowOut.getAttribute(shadowData.getAttributeByIndex(i).type))
                End If
            Next
            Return ShadowOut
        End SyncLock

    End Function

    ''' <summary>
    ''' A group with a profile contributes one entry built from the profile defaults, all tracked,
    ''' and does not descend further. A group without one adds an untracked entry from its own type
    ''' list and recurses. groupID and groupName are assigned inside the loop, so an empty defaults
    ''' list leaves them unset.
    ''' </summary>
    Public Sub getDefaults(ByVal lst As List(Of groupData))
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) Then

                Dim grp As New groupData(instrumentProfile.defaults.getTypeList(), True)
                For i As Integer = 0 To instrumentProfile.defaults.getAttributeCount - 1
                    grp.groupID = id
                    grp.groupName = getName()
                    grp.attributes.getAttributeByIndex(i).setValue(instrumentProfile.defaults.getAttributeByIndex(i).value)
                    grp.attributes.getAttributeByIndex(i).track = True

                Next
                lst.Add(grp)
            Else


                Dim grp As New groupData(Attributes.getTypeList(), True)
                For i As Integer = 0 To Attributes.getAttributeCount - 1
                    grp.groupID = id
                    grp.groupName = getName()
                    grp.attributes.getAttributeByIndex(i).track = False

                Next
                lst.Add(grp)
                For Each c As group In groups
                    c.getDefaults(lst)


                Next

            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Only profile-owning groups emit an entry, with tracked copies of their current Attributes.
    ''' Groups without a profile only recurse, so the result lists leaves in depth-first order.
    ''' </summary>
    Public Sub getAttributeGroupData(ByVal lst As List(Of groupData))
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) Then

                Dim grp As New groupData(Attributes.getTypeList(), True)
                For i As Integer = 0 To Attributes.getAttributeCount - 1
                    grp.groupID = id
                    grp.groupName = getName()
                    grp.attributes.getAttributeByIndex(i).setValue(Attributes.getAttributeByIndex(i).value)
                    grp.attributes.getAttributeByIndex(i).track = True

                Next
                lst.Add(grp)
            Else


                For Each c As group In groups
                    c.getAttributeGroupData(lst)


                Next

            End If
        End SyncLock
    End Sub

    Public Function getAttributeCount() As Integer
        Return Attributes.getAttributeCount()

    End Function

    ''' <summary>
    ''' Tracking is written only for the originating call (original and not shadow), and the counter
    ''' rises when the attribute was untracked or the counter is still zero. Shadow values are
    ''' written only on leaves, because inner groups pass the shadow call on to their children.
    ''' </summary>
    Private Sub setDataReference(ByRef attr As AttributeData, ByRef trk As AttributeData, ByRef shdw As AttributeData, ByVal value As Integer, ByVal original As Boolean, ByVal shadow As Boolean, Optional ByVal p As Guid = Nothing)
        If original And shadow = False Then
            trk.setValue(value)
            If Not trk.track Or trackedAttributes = 0 Then trackedAttributes += 1
            trk.track = True
        End If


        If groups.Count = 0 Then
            If shadow Then
                shdw.setValue(value)
                shdw.track = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' The originating node records tracking, and children receive original=False so they only
    ''' inherit the value. A leaf with a profile forwards non-shadow values straight to it, so the
    ''' profile changes at once, before any output call.
    ''' </summary>
    Public Sub setSingleAttribute(ByVal attrType As Integer, ByVal value As Integer, Optional ByVal original As Boolean = True, Optional ByVal shadow As Boolean = False)
        Dim id As Guid
        
        SyncLock syncObject
            setDataReference(Attributes.getAttribute(attrType), trackingData.getAttribute(attrType), shadowData.getAttribute(attrType), value, original, shadow, id)
            If groups.Count > 0 Then
                For Each g As group In groups

                    g.setSingleAttribute(attrType, value, False, shadow)
                Next
            Else
                If Not IsNothing(instrumentProfile) And shadow = False Then
                    instrumentProfile.setAttribute(attrType, value)
                End If
            End If
        End SyncLock


    End Sub
    ''' <summary>
    ''' Scales each 8-bit channel to 16 bits by multiplying by 256, e.g. R=128 becomes 32768 and
    ''' R=255 becomes 65280. Holding the lock across the three calls stops other lock holders from
    ''' seeing a half-set colour.
    ''' </summary>
    Public Sub setSingleAttribute(ByVal value As Color, Optional ByVal original As Boolean = True, Optional ByVal shadow As Boolean = False)
        SyncLock syncObject
            setSingleAttribute(AttributeRegistry.getIndex("Color Red"), value.R * 256, original, shadow)
            setSingleAttribute(AttributeRegistry.getIndex("Color Green"), value.G * 256, original, shadow)
            setSingleAttribute(AttributeRegistry.getIndex("Color Blue"), value.B * 256, original, shadow)

        End SyncLock


    End Sub

    Public Function getSingleAttribute(ByVal t As Integer) As Integer
        SyncLock syncObject
            Return Attributes.getAttribute(t).value
        End SyncLock

    End Function

    ''' <summary>
    ''' Inner groups pass the same list down, and each leaf stores its own clone, so later edits to
    ''' attribs or to another leaf's list do not leak across.
    ''' </summary>
    Public Sub setAttributes(ByVal attribs As AttributeList)
        SyncLock syncObject
            If groups.Count = 0 Then
                Attributes = attribs.Clone()
            Else

                For i As Integer = 0 To groups.Count - 1
                    groups(i).setAttributes(attribs)
                Next
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The value is stored at every level of the subtree. Only leaves hand their list to the
    ''' profile, in preOutput.
    ''' </summary>
    Public Sub setSubmaster(ByVal index As Integer, ByVal val As Integer, Optional ByVal original As Boolean = True)
        SyncLock syncObject
            submasterValues(index) = val
            For Each g As group In groups
                g.setSubmaster(index, val, False)

            Next

        End SyncLock


    End Sub

    ''' <summary>
    ''' Takes the highest submaster level and applies it as the Intensity override for this node and
    ''' all children. For slots 0, 40000 and 12000 it applies 40000. Because lastValue starts at 0,
    ''' all-zero or negative slots yield 0.
    ''' </summary>
    Public Sub trackSubmasters()

        Dim lastValue As Integer = 0
        For i As Integer = 0 To submasterValues.Count - 1

            If submasterValues(i) > lastValue Then
                SyncLock syncObject
                    lastValue = submasterValues(i)
                End SyncLock
            End If


        Next
        setOverrideValue(AttributeRegistry.getIndex("Intensity"), lastValue)
    End Sub

    ''' <summary>
    ''' Replaces the tracking list with a clone, so the caller keeps ownership of attribs.
    ''' </summary>
    Public Sub setTracking(ByVal attribs As AttributeList)
        SyncLock syncObject
            trackingData = attribs.Clone
        End SyncLock

    End Sub


    ''' <summary>
    ''' Removing any earlier copy before Add moves p to the end without duplicating it. The loop
    ''' then walks backwards so RemoveAt does not skip entries, and it drops every palette, p
    ''' included, that no leaf in the subtree still references in its Override.
    ''' </summary>
    Public Sub addPalette(ByVal p As Guid)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                If palettes(i) = p Then

                    palettes.RemoveAt(i)
                    Exit For

                End If
            Next
            palettes.Add(p)
            'need to get bottom up element list
            'for each palette element, test if there's an ovrriden element in it
            'if not remove the palette

            Dim children As New List(Of Valnevo.group)

            getBottomMostChildren(children)

            For i As Integer = palettes.Count - 1 To 0 Step -1

                Dim isValid As Boolean = False
                For Each c As group In children
                    If c.isPaletteValid(palettes(i)) Then
                        isValid = True
                        Exit For
                    End If

                Next
                If Not isValid Then
                    palettes.RemoveAt(i)
                End If
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Returning from inside SyncLock releases the lock. Only this node's own Override is checked,
    ''' which is why addPalette calls it on leaves.
    ''' </summary>
    Public Function isPaletteValid(ByVal p As Guid) As Boolean
        SyncLock syncObject


            For i As Integer = 0 To Override.getAttributeCount - 1

                If Override.getAttributeByIndex(i).paletteID = p Then
                    Return True
                End If

            Next
        End SyncLock


        Return False
    End Function

    ''' <summary>
    ''' isValid turns true at the first group found in lst and then stays true for all of that
    ''' group's descendants. pal.setAttributes receives every group in the subtree.
    ''' </summary>
    Public Sub setPaletteRecursive(ByVal pal As palette, ByVal lst As List(Of group), Optional ByVal isValid As Boolean = False)
        SyncLock syncObject
            If Not isValid AndAlso lst.Contains(Me) Then
                isValid = True
            End If

            pal.setAttributes(Me)

            For Each g As group In groups

                g.setPaletteRecursive(pal, lst, isValid)


            Next
        End SyncLock

    End Sub
    ''' <summary>
    ''' A group listed in exceptions is skipped together with its whole subtree, because the
    ''' recursion sits inside the test. Elsewhere, shadow attributes tied to paletteID are reset to
    ''' 0 and unlinked.
    ''' </summary>
    Public Sub clearPaletteData(ByVal exceptions As List(Of group), ByVal paletteID As Guid)
        SyncLock syncObject
            If Not exceptions.Contains(Me) Then
                For i As Integer = 0 To shadowData.getAttributeCount - 1

                    If paletteID = shadowData.getAttributeByIndex(i).paletteID Then
                        shadowData.getAttributeByIndex(i).paletteID = Guid.Empty
                        shadowData.getAttributeByIndex(i).setValue(0)

                    End If

                Next
                For Each g As group In groups
                    g.clearPaletteData(exceptions, paletteID)

                Next


            End If

        End SyncLock


    End Sub
    ''' <summary>
    ''' The top call also applies attributes that have only shadowTrack set. Children are called
    ''' with False, so they apply only tracked ones. setOverrideValue already recurses downward, so
    ''' a value set here reaches all leaves. Palette ids are copied by index, which relies on
    ''' Override and shadowData sharing one layout.
    ''' </summary>
    Public Sub setOverrideFromShadows(Optional ByVal original As Boolean = True)
        SyncLock syncObject
            Dim lst As AttributeList = shadowData
            For i As Integer = 0 To lst.getAttributeCount - 1
                If lst.getAttributeByIndex(i).track Or (original And lst.getAttributeByIndex(i).shadowTrack) Then
                    setOverrideValue(lst.getAttributeByIndex(i).type, lst.getAttributeByIndex(i).value)
                End If
                If lst.getAttributeByIndex(i).shadowTrack Then
                    Override.getAttributeByIndex(i).paletteID = lst.getAttributeByIndex(i).paletteID
                End If

            Next
            lst = Nothing
            For Each g As group In groups
                g.setOverrideFromShadows(False)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Records transitions instead of applying them. Each qualifying shadow attribute adds one
    ''' entry per leaf under this node, so 2 attributes over 3 leaves add 6 entries. Children then
    ''' add entries for their own tracked attributes, with themselves as parent.
    ''' </summary>
    Public Sub setTransitionsFromShadows(ByVal transitionList As List(Of group.transitionData), Optional ByVal original As Boolean = True)
        SyncLock syncObject
            Dim lst As AttributeList = shadowData
            For i As Integer = 0 To lst.getAttributeCount - 1
                If lst.getAttributeByIndex(i).track Or (original And lst.getAttributeByIndex(i).shadowTrack) Then
                    Dim embers As New List(Of group)
                    getBottomMostChildren(embers)
                    For Each c As group In embers
                        Dim td As New transitionData
                        td.grp = c
                        td.parent = Me
                        td.attribute = lst.getAttributeByIndex(i).type
                        td.value = lst.getAttributeByIndex(i).value
                        td.paletteID = lst.getAttributeByIndex(i).paletteID
                        transitionList.Add(td)
                    Next

                End If
                If lst.getAttributeByIndex(i).shadowTrack Then
                    Override.getAttributeByIndex(i).paletteID = lst.getAttributeByIndex(i).paletteID
                End If

            Next
            lst = Nothing
            For Each g As group In groups
                g.setTransitionsFromShadows(transitionList, False)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' shadowTrack and the palette id are set across the whole subtree, but track is set only on
    ''' the node that received the original call.
    ''' </summary>
    Public Sub setPaletteShadowVal(ByVal attr As Integer, ByVal val As Integer, ByVal palID As Guid, Optional ByVal original As Boolean = True)
        SyncLock syncObject
            shadowData.getAttribute(attr).setValue(val)
            If original Then

                shadowData.getAttribute(attr).track = True
            End If
            shadowData.getAttribute(attr).shadowTrack = True
            shadowData.getAttribute(attr).paletteID = palID
            For Each g As group In groups
                g.setPaletteShadowVal(attr, val, palID, False)

            Next
        End SyncLock

    End Sub
    ''' <summary>
    ''' -1 means the attribute was not set through a palette shadow. Callers must tell this apart
    ''' from real values.
    ''' </summary>
    Public Function getPaletteShadowValue(ByVal attr As Integer) As Integer
        SyncLock syncObject

            If shadowData.getAttribute(attr).shadowTrack Then

                Return shadowData.getAttribute(attr).value
            End If
            Return -1
        End SyncLock

    End Function

    ''' <summary>
    ''' Walks up through the parents, and the node's own id also counts, so a group counts as its
    ''' own child.
    ''' </summary>
    Public Function isChildOf(ByVal idVal As Guid) As Boolean
        If idVal = getID() Then
            Return True
        End If
        If Not IsNothing(Parent) Then
            Return Parent.isChildOf(idVal)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Merges tracked override flags from the whole subtree into attr. It only sets flags, so
    ''' callers that want a fresh result must start with a cleared list.
    ''' </summary>
    Public Sub getAllTrackedAttributes(ByVal attr As AttributeList)
        SyncLock syncObject
            For i As Integer = 0 To Override.getAttributeCount - 1
                If Override.getAttributeByIndex(i).track Then
                    attr.getAttribute(Override.getAttributeByIndex(i).type).track = True
                End If

            Next
            For Each g As group In groups
                g.getAllTrackedAttributes(attr)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' The ids are copied under the lock, so the caller can iterate or change the copy while other
    ''' threads edit palettes.
    ''' </summary>
    Public Function getPalettes() As List(Of Guid)
        Dim cloneList As New List(Of Guid)
        SyncLock syncObject
            For i As Integer = 0 To palettes.Count - 1
                cloneList.Add(palettes(i))
            Next

        End SyncLock
        Return cloneList

    End Function

    ''' <summary>
    ''' Clears Override palette ids by shadowData's index range, which relies on both lists having
    ''' the same length. Children run after this node's lock block and take the lock again
    ''' themselves.
    ''' </summary>
    Public Sub clearPalettes()
        SyncLock syncObject
            palettes.Clear()
            For i As Integer = 0 To shadowData.getAttributeCount - 1
                shadowData.getAttributeByIndex(i).paletteID = Guid.Empty
                Override.getAttributeByIndex(i).paletteID = Guid.Empty
            Next
        End SyncLock

        For i As Integer = 0 To groups.Count - 1
            groups(i).clearPalettes()


        Next

    End Sub

    ''' <summary>
    ''' A profile leaf reads the profile's own values rather than Attributes. A profile without
    ''' Intensity reports 65535.
    ''' </summary>
    Public Function getIntensity() As Integer


        SyncLock syncObject


            If IsNothing(instrumentProfile) Then
                Return Attributes.getAttribute(AttributeRegistry.getIndex("Intensity")).value
            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Intensity")) Then
                    Return instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Intensity")).value


                Else
                    Return 65535
                End If


            End If
        End SyncLock

    End Function
    ''' <summary>
    ''' Only Color Red is checked in the profile, and Green and Blue are assumed to exist with it.
    ''' Each channel goes through common.toInt8 before Color.FromArgb. A profile without red reports
    ''' white.
    ''' </summary>
    Public Function getColor() As Color
        SyncLock syncObject

            If IsNothing(instrumentProfile) Then
                Return Color.FromArgb(common.toInt8(Attributes.getAttribute(AttributeRegistry.getIndex("Color Red")).value), common.toInt8(Attributes.getAttribute(AttributeRegistry.getIndex("Color Green")).value), common.toInt8(Attributes.getAttribute(AttributeRegistry.getIndex("Color Blue")).value))

            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Color Red")) Then
                    Return Color.FromArgb(common.toInt8(instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Color Red")).value), common.toInt8(instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Color Green")).value), common.toInt8(instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Color Blue")).value))
                Else
                    Return Color.FromArgb(255, 255, 255)
                End If


            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Falls back to 0 when the profile has no Focus attribute.
    ''' </summary>
    Public Function getFocus() As Integer
        SyncLock syncObject

            If IsNothing(instrumentProfile) Then
                Return Attributes.getAttribute(AttributeRegistry.getIndex("Focus")).value

            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Focus")) Then
                    Return instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Focus")).value
                End If
                Return 0



            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Falls back to 32767 when the profile has no Tilt, the same value the constructor sets.
    ''' </summary>
    Public Function getTilt() As Integer
        SyncLock syncObject

            If IsNothing(instrumentProfile) Then
                Return Attributes.getAttribute(AttributeRegistry.getIndex("Tilt")).value

            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Tilt")) Then
                    Return instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Tilt")).value
                End If
                Return 32767
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Falls back to 32767 when the profile has no Pan, matching getTilt.
    ''' </summary>
    Public Function getPan() As Integer
        SyncLock syncObject

            If IsNothing(instrumentProfile) Then
                Return Attributes.getAttribute(AttributeRegistry.getIndex("Pan")).value

            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Pan")) Then
                    Return instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Pan")).value
                End If
                Return 32767
            End If

        End SyncLock
    End Function

    ''' <summary>
    ''' Falls back to 0 when the profile has no Beam attribute.
    ''' </summary>
    Public Function getBeam() As Integer
        SyncLock syncObject
            If IsNothing(instrumentProfile) Then
                Return Attributes.getAttribute(AttributeRegistry.getIndex("Beam")).value

            Else
                If instrumentProfile.Attributes.containsAttribute(AttributeRegistry.getIndex("Beam")) Then
                    Return instrumentProfile.Attributes.getAttribute(AttributeRegistry.getIndex("Beam")).value
                End If
                Return 0


            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Only tracked entries in attribs are applied. The track argument becomes setSingleAttribute's
    ''' original flag, so with the default False the target only inherits values and records no
    ''' tracking. A findId not in this subtree does nothing.
    ''' </summary>
    Public Sub setAttributesByID(ByVal attribs As AttributeList, ByVal findId As Guid, Optional ByVal track As Boolean = False)
        SyncLock syncObject
            Dim grp As group = findByID(findId)

            If Not IsNothing(grp) Then
                For i As Integer = 0 To attribs.getAttributeCount - 1
                    If attribs.getAttributeByIndex(i).track Then
                        grp.setSingleAttribute(attribs.getAttributeByIndex(i).type, attribs.getAttributeByIndex(i).value, track)
                    End If
                Next
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The lookup runs before the lock is taken. Keyframes are cleared by index i, which assumes
    ''' attribs is laid out like the target's Override list. Entries are applied when tracked or
    ''' override-enabled, and each carries its palette id.
    ''' </summary>
    Public Sub setOverridesByID(ByVal attribs As AttributeList, ByVal findId As Guid, ByVal clearKeyframes As Boolean)
        Dim grp As group = findByID(findId)
        SyncLock syncObject
            If Not IsNothing(grp) Then
                For i As Integer = 0 To attribs.getAttributeCount - 1
                    If attribs.getAttributeByIndex(i).track Or attribs.getAttributeByIndex(i).overrideEnabled Then
                        If clearKeyframes Then
                            grp.Override.getAttributeByIndex(i).values.Clear()
                        End If
                        grp.setOverrideValue(attribs.getAttributeByIndex(i).type, attribs.getAttributeByIndex(i).value, , , attribs.getAttributeByIndex(i).paletteID)
                    End If

                Next
            End If
        End SyncLock


    End Sub

    ''' <summary>
    ''' Priority is profile pre-effect value, then an enabled override, then the base attribute.
    ''' Groups without a profile never consult effects here.
    ''' </summary>
    Public Function getOutputValue(ByVal attr As Integer) As Integer
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) Then
                Return instrumentProfile.getPreEffectValue(attr)
            Else

                If Override.getAttribute(attr).overrideEnabled Then
                    Return Override.getAttribute(attr).value
                End If
                Return getSingleAttribute(attr)
            End If
        End SyncLock
    End Function


    ''' <summary>
    ''' Each group finds its first entry in lstA and lstB by id. For each type, the start comes from
    ''' A's tracked value, else from the parent's crossFadeA. The target comes from B's tracked or
    ''' palette-linked value, else from the parent's tracked crossFadeB, else the start is kept. The
    ''' parent fills its buffers before recursing, so children see them. The result goes to
    ''' Attributes, or to shadowData when shadow is set.
    ''' </summary>
    Public Sub crossfadeGroups(ByVal lstA As List(Of groupData), ByVal lstB As List(Of groupData), ByVal factor As Double, ByVal cueTime As Double, Optional ByVal shadow As Boolean = False)
        crossFadeA.Clear()
        crossFadeB.Clear()
        Dim attrA As AttributeList = Nothing
        Dim attributeDataA As AttributeData = Nothing
        Dim attrB As AttributeList = Nothing
        For i As Integer = 0 To lstA.Count - 1
            If lstA(i).groupID = id Then
                attrA = lstA(i).attributes
                Exit For

            End If
        Next
        For i As Integer = 0 To lstB.Count - 1
            If lstB(i).groupID = id Then
                attrB = lstB(i).attributes
                Exit For

            End If
        Next

        Dim attributeDataB As AttributeData = Nothing
        Dim attributeDataC As AttributeData = Nothing
        Dim attributeDataD As AttributeData = Nothing
        SyncLock syncObject
            For i As Integer = 0 To typeList.Count - 1
                If Not IsNothing(attrA) Then

                    ' attributeDataA and attributeDataB stay Nothing when their list is missing,
                    ' and the AndAlso and OrElse tests below skip them in that case.
                    attributeDataA = attrA.getAttribute(typeList(i))
                End If
                If Not IsNothing(attrB) Then

                    attributeDataB = attrB.getAttribute(typeList(i))
                End If
                attributeDataC = crossFadeA.getAttribute(typeList(i))
                attributeDataD = crossFadeB.getAttribute(typeList(i))
                'because we can be adding a attribute which only exists in a nother profile that we aren't crossfading to, we need to assume the falue of the current output value for attributes value B
                If Not IsNothing(instrumentProfile) AndAlso Not instrumentProfile.Attributes.containsAttribute(typeList(i)) Then
                    Continue For
                End If

                If Not IsNothing(attrA) AndAlso attributeDataA.track Then
                    attributeDataC.track = True
                    attributeDataC.setValue(attributeDataA.getValueAtTime(cueTime))
                Else
                    If Not IsNothing(Parent) Then

                        'using the shadow values
                        attributeDataC.setValue(Parent.crossFadeA.getAttribute(typeList(i)).getValueAtTime(cueTime))
                    End If
                End If
                Dim nochange As Boolean = False
                If IsNothing(attrB) OrElse ((attributeDataB.track = False And attributeDataB.paletteID = Guid.Empty)) Then
                    If Not IsNothing(Parent) Then

                        'using the shadow values
                        If Parent.crossFadeB.getAttribute(typeList(i)).track Then
                            attributeDataD.setValue(Parent.crossFadeB.getAttribute(typeList(i)).getValueAtTime(cueTime))
                            attributeDataD.track = True
                        Else
                            nochange = True
                        End If
                    End If
                Else
                    attributeDataD.track = True
                    If attributeDataB.paletteID <> Guid.Empty And shadow Then
                        attributeDataD.setValue(attributeDataB.getValueAtTime(cueTime))
                    Else
                        attributeDataD.setValue(attributeDataB.getValueAtTime(cueTime))
                    End If
                    attributeDataD.paletteID = attributeDataB.paletteID
                End If
                If Not nochange Then
                    ' Linear blend from start to target, with the factor clamped at 1. For
                    ' vala=1000, valb=3000 and factor 0.25: 1000 - (-2000 * 0.25) = 1500. A factor
                    ' of 1 or more gives valb exactly.
                    Dim vala As Integer = attributeDataC.getValueAtTime(cueTime)

                    Dim valb As Integer = attributeDataD.getValueAtTime(cueTime)

                    Dim fvalue As Integer
                    If factor < 1 Then
                        fvalue = CInt(vala - ((vala - valb) * factor))
                    Else
                        fvalue = valb
                    End If
                    If Not shadow Then
                        Attributes.getAttribute(typeList(i)).setValue(fvalue)
                        Attributes.getAttribute(typeList(i)).track = attributeDataD.track
                    Else
                        shadowData.getAttribute(typeList(i)).setValue(fvalue)
                        shadowData.getAttribute(typeList(i)).track = attributeDataD.track
                    End If

                Else
                    ' With no target anywhere, the start value and its track flag are written, so
                    ' the attribute holds its current level through the fade.
                    If Not shadow Then
                        Attributes.getAttribute(typeList(i)).setValue(attributeDataC.getValueAtTime(cueTime))
                        Attributes.getAttribute(typeList(i)).track = attributeDataC.track
                    Else
                        shadowData.getAttribute(typeList(i)).setValue(attributeDataC.getValueAtTime(cueTime))
                        shadowData.getAttribute(typeList(i)).track = attributeDataC.track
                    End If

                End If

                ' Only non-shadow passes reach the profile, so shadow crossfades change stored
                ' data but not the profile's attributes.
                If Not IsNothing(instrumentProfile) And Not shadow Then
                    instrumentProfile.setAttribute(typeList(i), Attributes.getAttribute(typeList(i)).getValueAtTime(cueTime))
                End If

            Next
        End SyncLock


        For i As Integer = 0 To groups.Count - 1

            groups(i).crossfadeGroups(lstA, lstB, factor, cueTime, shadow)
        Next

    End Sub

    ''' <summary>
    ''' This node is written only if its Override list has the type. A child is overwritten when it
    ''' has no tracked override of its own, or always when OverrideChildren is True. Children get
    ''' original=False, which untracks any explicit override they held.
    ''' </summary>
    Public Sub setOverrideValue(ByVal attr As Integer, ByVal val As Integer, Optional ByVal original As Boolean = True, Optional ByVal OverrideChildren As Boolean = True, Optional ByVal paletteID As Guid = Nothing)
        SyncLock syncObject
            If Override.containsAttribute(attr) Then

                setOverrideReference(Override.getAttribute(attr), val, original, False, paletteID)
            End If


            For i As Integer = 0 To groups.Count - 1
                If groups(i).getOverrideData().getAttribute(attr).track = False Or OverrideChildren Then
                    groups(i).setOverrideValue(attr, val, False, OverrideChildren, paletteID)
                End If
            Next
        End SyncLock

    End Sub


    ''' <summary>
    ''' Keyframe values are cleared first, so a fixed override replaces any timed curve. With
    ''' original set, the value becomes tracked and is counted once. With original False, a tracked
    ''' value is untracked and the count drops. Either way the override ends up enabled with the
    ''' given value and palette.
    ''' </summary>
    Private Sub setOverrideReference(ByRef attr As AttributeData, ByVal value As Integer, ByVal original As Boolean, ByVal shadow As Boolean, Optional ByVal p As Guid = Nothing)
        SyncLock syncObject
            attr.values.Clear()
            If original And shadow = False Then
                attr.setValue(value)
                If Not attr.track Or overridenAttributes = 0 Then overridenAttributes += 1
                attr.track = True
            Else
                If original = False Then
                    If attr.track Then
                        attr.track = False

                        overridenAttributes -= 1
                    End If
                End If


            End If

            attr.paletteID = p
            attr.setValue(value)
            attr.overrideEnabled = True
        End SyncLock

    End Sub

    ''' <summary>
    ''' Re-applies each tracked override with OverrideChildren False, then recurses. Parents
    ''' therefore write before children, and a child's own tracked override is both skipped by the
    ''' parent and re-applied by the child.
    ''' </summary>
    Public Sub RecalculateOverrides()
        SyncLock syncObject
            For i As Integer = 0 To Override.getAttributeCount - 1
                If Override.getAttributeByIndex(i).track Then
                    setOverrideValue(Override.getAttributeByIndex(i).type, Override.getAttributeByIndex(i).value, True, False)
                End If

            Next
            For Each g As group In groups
                g.RecalculateOverrides()

            Next
        End SyncLock

    End Sub


    ''' <summary>
    ''' Inner groups only drop tracking. Leaves also disable the override unless bypassOverride is
    ''' set. Children are always called with the default, so descendant leaves are disabled whatever
    ''' this node was asked.
    ''' </summary>
    Public Sub clearOverrideTrack(ByVal attr As Integer, Optional ByVal bypassOverride As Boolean = False)
        SyncLock syncObject
            If Override.getAttribute(attr).track Then
                overridenAttributes -= 1
                Override.getAttribute(attr).track = False
            End If

            If groups.Count = 0 Then
                Override.getAttribute(attr).track = False
                If Not bypassOverride Then
                    Override.getAttribute(attr).overrideEnabled = False
                End If


            End If

            For i As Integer = 0 To groups.Count - 1
                groups(i).clearOverrideTrack(attr)

            Next
        End SyncLock

    End Sub


    ''' <summary>
    ''' Returns True as soon as any node in the subtree has a positive override count.
    ''' </summary>
    Public Function containsOverriden() As Boolean
        SyncLock syncObject
            If overridenAttributes > 0 Then
                Return True
            End If
            For i As Integer = 0 To groups.Count - 1
                If groups(i).containsOverriden Then
                    Return True
                End If

            Next

            Return False
        End SyncLock

    End Function

    ''' <summary>
    ''' The top call returns early when nothing in the subtree is overridden. Children are called
    ''' with False, so each one clears unconditionally. Every attribute is disabled, tracked ones
    ''' also lose their keyframes, and the counter is then forced to 0.
    ''' </summary>
    Public Sub clearOverrides(Optional ByVal original As Boolean = True)
        SyncLock syncObject
            If original Then
                If Not containsOverriden() Then
                    Exit Sub


                End If

            End If
            For i As Integer = 0 To Override.getAttributeCount - 1
                If Override.getAttributeByIndex(i).track Then
                    overridenAttributes -= 1
                    Override.getAttributeByIndex(i).track = False
                    Override.getAttributeByIndex(i).values.Clear()
                End If
                Override.getAttributeByIndex(i).overrideEnabled = False

            Next
            overridenAttributes = 0

            For i As Integer = 0 To groups.Count - 1
                groups(i).clearOverrides(False)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' The same early exit as clearOverrides applies. Children that hold their own tracked override
    ''' for attr, and their subtrees, keep it.
    ''' </summary>
    Public Sub clearOverrideValue(ByVal attr As Integer, Optional ByVal original As Boolean = True)
        SyncLock syncObject
            If original Then
                If Not containsOverriden() Then
                    Exit Sub


                End If

            End If


            If Override.getAttribute(attr).track Then
                overridenAttributes -= 1
                Override.getAttribute(attr).track = False
            End If
            Override.getAttribute(attr).overrideEnabled = False
            For i As Integer = 0 To groups.Count - 1
                If Not groups(i).getOverrideData.getAttribute(attr).track Then
                    groups(i).clearOverrideValue(attr, False)
                End If
            Next
        End SyncLock

    End Sub


    ''' <summary>
    ''' Collects leaves depth-first in child order. A leaf adds itself, so calling this on a leaf
    ''' yields a one-item list.
    ''' </summary>
    Public Sub getBottomMostChildren(ByVal lst As List(Of group))
        SyncLock syncObject
            If groups.Count = 0 Then
                lst.Add(Me)
            Else

                For i As Integer = 0 To groups.Count - 1
                    groups(i).getBottomMostChildren(lst)

                Next
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The effect modifier is looked up before the lock, and only for leaves. A leaf profile gets
    ''' the live Override list and submaster list. The modifier is cleared when the container
    ''' returns nothing or an empty modifier, so stale effects do not persist.
    ''' </summary>
    Public Sub preOutput()
        Dim ef As effectAttributes = Nothing
        If getChildCount() = 0 Then
            If Not IsNothing(Effects) Then
                ef = Effects.getEffectModifier(id)
                
            End If

        End If
        SyncLock syncObject

            If groups.Count = 0 Then

                If Not IsNothing(instrumentProfile) Then
                    instrumentProfile.setOverride(Override)
                    If Not IsNothing(ef) AndAlso ef.getAttributeCount > 0 Then
                        instrumentProfile.setModifier(ef)
                    Else
                        instrumentProfile.clearModifier()
                    End If
                    instrumentProfile.setSubmasters(submasterValues)

                End If
            Else


                For i As Integer = 0 To groups.Count - 1
                    groups(i).preOutput()
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Held leaves skip output. Groups without a profile do nothing, and inner groups only recurse.
    ''' </summary>
    Public Sub outputDMX()
        SyncLock syncObject
            If groups.Count = 0 Then
                If Not IsNothing(instrumentProfile) Then
                    If holdGroup = False Then
                        instrumentProfile.outputDMX()
                    End If

                End If
            Else
                For i As Integer = 0 To groups.Count - 1
                    groups(i).outputDMX()

                Next

            End If
        End SyncLock


    End Sub

    ''' <summary>
    ''' Applies tracked entries as shadow writes with original False, so only leaves under the found
    ''' group store shadow values and tracking is left alone.
    ''' </summary>
    Public Sub setShadowsByID(ByVal attribs As AttributeList, ByVal findId As Guid)
        Dim grp As group = findByID(findId)
        SyncLock syncObject
            If Not IsNothing(grp) Then
                For i As Integer = 0 To attribs.getAttributeCount - 1
                    If attribs.getAttributeByIndex(i).track Then
                        grp.setSingleAttribute(attribs.getAttributeByIndex(i).type, attribs.getAttributeByIndex(i).value, False, True)
                    End If
                Next
            End If
        End SyncLock


    End Sub

    ''' <summary>
    ''' A group counts as ignored only when it has no counted overrides and no linked palettes.
    ''' Children are not consulted.
    ''' </summary>
    Public Function isIgnored() As Boolean
        If overridenAttributes > 0 Or palettes.Count > 0 Then
            Return False


        End If
        Return True


    End Function

    Public Function isHold() As Boolean
        Return holdGroup
    End Function


    ''' <summary>
    ''' Returns the union of type indexes across the subtree, without duplicates, in the order first
    ''' met from this node downward.
    ''' </summary>
    Public Function getTypeList() As List(Of Integer)

        Dim lst As New List(Of Integer)
        getTypeListRecursive(lst)
        Return lst

    End Function



    Private Sub getTypeListRecursive(ByVal lst As List(Of Integer))
        SyncLock syncObject

            For i As Integer = 0 To typeList.Count - 1
                If Not lst.Contains(typeList(i)) Then
                    lst.Add(typeList(i))
                End If
            Next
            For Each g As group In groups
                g.getTypeListRecursive(lst)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Matches by id, and this node itself counts as contained.
    ''' </summary>
    Public Function containsChild(ByVal g As group) As Boolean
        If id = g.getID Then
            Return True
        End If
        SyncLock syncObject

            For Each grp As group In groups
                If grp.containsChild(g) Then
                    Return True
                End If
            Next

        End SyncLock
        Return False


    End Function
    Public Sub setHold(ByVal b As Boolean)
        holdGroup = b
        SyncLock syncObject

            For Each g As group In groups
                g.setHold(b)

            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Depth-first preorder search that returns the first match, or Nothing. It takes no lock of
    ''' its own.
    ''' </summary>
    Public Function findByID(ByVal findId As Guid) As group
        If id = findId Then
            Return Me


        End If
        Dim value As group

        For i As Integer = 0 To groups.Count - 1
            value = groups(i).findByID(findId)
            If Not IsNothing(value) Then
                Return value
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' On a profile node, defaults are copied by index, which assumes Attributes shares the order
    ''' of profile.defaults. Other nodes get white at 65535 per channel, pan and tilt 32767, and
    ''' Intensity tracked. Children are reset after the lock block.
    ''' </summary>
    Public Sub clearAttributes()
        'do we have a group above and clear all the attributes currently underneath us
        SyncLock syncObject
            Attributes.Clear()
            If Not IsNothing(instrumentProfile) Then
                For i As Integer = 0 To instrumentProfile.defaults.getAttributeCount - 1
                    Attributes.getAttributeByIndex(i).setValue(instrumentProfile.defaults.getAttributeByIndex(i).value)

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

        For i As Integer = 0 To groups.Count - 1
            groups(i).clearAttributes()
        Next
    End Sub

    ''' <summary>
    ''' Resets tracking in the same way clearAttributes resets base values, for the whole subtree,
    ''' and also sets ignoreGroup.
    ''' </summary>
    Public Sub clearTracking()

        SyncLock syncObject
            ignoreGroup = True
            trackingData.Clear()

            If Not IsNothing(instrumentProfile) Then
                For i As Integer = 0 To instrumentProfile.defaults.getAttributeCount - 1
                    trackingData.getAttributeByIndex(i).setValue(instrumentProfile.defaults.getAttributeByIndex(i).value)

                Next
            Else

                trackingData.getAttribute(AttributeRegistry.getIndex("Color Red")).setValue(65535)
                trackingData.getAttribute(AttributeRegistry.getIndex("Color Green")).setValue(65535)
                trackingData.getAttribute(AttributeRegistry.getIndex("Color Blue")).setValue(65535)
                trackingData.getAttribute(AttributeRegistry.getIndex("Tilt")).setValue(32767)
                trackingData.getAttribute(AttributeRegistry.getIndex("Pan")).setValue(32767)
                trackingData.getAttribute(AttributeRegistry.getIndex("Intensity")).track = True
            End If


            For i As Integer = 0 To groups.Count - 1
                groups(i).clearTracking()
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' Parent must not be Nothing, or this throws at once. The old parent drops this group (its
    ''' profile gets a disposing output) and rebuilds its lists. After the move, this group rebuilds
    ''' and pushes the change up through its new ancestors.
    ''' </summary>
    Public Sub moveToGroup(ByVal g As group)
        Parent.removeChild(Me)
        Parent.updateAttributes()

        g.addChild(Me)
        updateAttributes()

    End Sub

    ''' <summary>
    ''' shadow chooses whether shadowData or Attributes is reset. On nodes without a profile, a
    ''' shadow reset marks every shadow attribute tracked whatever track says. An exception from any
    ''' child ends the loop silently, so later siblings are not reset.
    ''' </summary>
    Public Sub setToDefault(ByVal shadow As Boolean, ByVal track As Boolean)
        'set back to defaults
        SyncLock syncObject
            If Not shadow Then
                Attributes.Clear()
                If Not IsNothing(instrumentProfile) Then
                    For i As Integer = 0 To instrumentProfile.defaults.getAttributeCount - 1
                        Attributes.getAttributeByIndex(i).setValue(instrumentProfile.defaults.getAttributeByIndex(i).value)
                        If track Then
                            Attributes.getAttributeByIndex(i).track = True
                        End If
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
                    For i As Integer = 0 To instrumentProfile.defaults.getAttributeCount - 1
                        shadowData.getAttributeByIndex(i).setValue(instrumentProfile.defaults.getAttributeByIndex(i).value)
                        If track Then
                            shadowData.getAttributeByIndex(i).track = True
                        End If
                    Next
                Else

                    shadowData.getAttribute(AttributeRegistry.getIndex("Color Red")).setValue(65535)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Color Green")).setValue(65535)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Color Blue")).setValue(65535)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Tilt")).setValue(32767)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Pan")).setValue(32767)
                    shadowData.getAttribute(AttributeRegistry.getIndex("Intensity")).track = True

                    For i As Integer = 0 To shadowData.getAttributeCount - 1
                        shadowData.getAttributeByIndex(i).track = True
                    Next


                End If

            End If
            Try


                For i As Integer = 0 To groups.Count - 1
                    groups(i).setToDefault(shadow, track)
                Next

            Catch ex As Exception

            End Try
        End SyncLock
    End Sub


    Public Function isThreadValid() As Boolean
        If Threading.Thread.CurrentThread.ManagedThreadId = threadLock Or threadLock = -1 Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Restores shadow defaults across the subtree and unlinks palettes on profile nodes. Track
    ''' flags are not set here.
    ''' </summary>
    Public Sub clearShadows()
        SyncLock syncObject
            shadowData.Clear()

            If Not IsNothing(instrumentProfile) Then
                For i As Integer = 0 To instrumentProfile.defaults.getAttributeCount - 1
                    shadowData.getAttributeByIndex(i).setValue(instrumentProfile.defaults.getAttributeByIndex(i).value)
                    shadowData.getAttributeByIndex(i).paletteID = Guid.Empty
                Next
            Else

                shadowData.getAttribute(AttributeRegistry.getIndex("Color Red")).setValue(65535)
                shadowData.getAttribute(AttributeRegistry.getIndex("Color Green")).setValue(65535)
                shadowData.getAttribute(AttributeRegistry.getIndex("Color Blue")).setValue(65535)

                shadowData.getAttribute(AttributeRegistry.getIndex("Tilt")).setValue(32767)
                shadowData.getAttribute(AttributeRegistry.getIndex("Pan")).setValue(32767)
            End If
        End SyncLock
        For i As Integer = 0 To groups.Count - 1
            groups(i).clearShadows()
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds every per-node list from the subtree's union type list, which discards current
    ''' values and overrides, then repeats up to the root so each ancestor covers the new types. It
    ''' takes no lock.
    ''' </summary>
    Public Sub updateAttributes()
        Dim cloneList As List(Of Integer) = getTypeList()
        Attributes = New AttributeList(cloneList)
        trackingData = New AttributeList(cloneList)
        shadowData = New AttributeList(cloneList)
        ShadowOut = New AttributeList(cloneList)
        Override = New AttributeList(cloneList)
        crossFadeA = New AttributeList(cloneList)
        crossFadeB = New AttributeList(cloneList)
        typeList.Clear()

        For i As Integer = 0 To cloneList.Count - 1
            typeList.Add(cloneList(i))
        Next

        If Not IsNothing(Parent) Then
            Parent.updateAttributes()
        End If


    End Sub

    ''' <summary>
    ''' value must not be Nothing, because bDisposing is set on it directly. The old profile gets
    ''' one output with bDisposing set. State is cleared, lists are rebuilt from the new type list,
    ''' defaults are applied by type, ancestors are rebuilt, and finally every attribute is pushed
    ''' into the new profile.
    ''' </summary>
    Public Sub setProfile(ByVal value As profile)
        SyncLock syncObject
            If (Not IsNothing(instrumentProfile)) Then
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

            For i As Integer = 0 To instrumentProfile.typeList.Count - 1
                typeList.Add(instrumentProfile.typeList(i))
            Next

            For i As Integer = 0 To value.defaults.getAttributeCount - 1

                Attributes.getAttribute(value.defaults.getAttributeByIndex(i).type).setValue(value.defaults.getAttributeByIndex(i).value)
            Next

            If Not IsNothing(Parent) Then
                Parent.updateAttributes()
            End If
            If (Not IsNothing(instrumentProfile)) Then
                For i As Integer = 0 To Attributes.getAttributeCount - 1
                    instrumentProfile.setAttribute(Attributes.getAttributeByIndex(i).type, Attributes.getAttributeByIndex(i).value)
                Next
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Every node in the subtree whose profile came from path prf gets a freshly loaded copy.
    ''' </summary>
    Public Sub reloadProfile(ByVal prf As String)
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) AndAlso instrumentProfile.getPath() = prf Then
                changeProfile(prf)

            End If

            For Each g As group In groups
                g.reloadProfile(prf)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Builds a new profile from prf on the same DMX output and carries over addressing, pan and
    ''' tilt inversion and the patched flag. setProfile then resets values to the new defaults.
    ''' </summary>
    Public Sub changeProfile(ByVal prf As String)
        SyncLock syncObject
            If Not IsNothing(instrumentProfile) Then
                Dim nProfile As New profile(instrumentProfile.dmxOut, prf)
                nProfile.setAddressList(instrumentProfile.getAddressList())
                nProfile.invertPan = instrumentProfile.invertPan
                nProfile.invertTilt = instrumentProfile.invertTilt
                nProfile.isPatched = instrumentProfile.isPatched
                setProfile(nProfile)
            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' The child shares this group's effect container. If this node has a profile, its Attributes
    ''' are pushed to that profile again. The child's type list does not reach ancestors here unless
    ''' setProfile runs.
    ''' </summary>
    Public Sub addChild(ByVal name As String, Optional ByVal prf As profile = Nothing)
        SyncLock syncObject
            Dim grp As New group(name, Effects)
            grp.Parent = Me

            groups.Add(grp)
            grp.clearAttributes()
            If Not IsNothing(prf) Then
                grp.setProfile(prf)
            End If
            If Not IsNothing(instrumentProfile) Then
                instrumentProfile.setAttributes(Attributes)

            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Clears the incoming group's disposing flag so its profile is live again after removeChild or
    ''' clearProfileData. Type lists are not rebuilt here; moveToGroup calls updateAttributes
    ''' afterwards.
    ''' </summary>
    Public Sub addChild(ByVal g As group)
        SyncLock syncObject
            g.Parent = Me
            If Not g.instrumentProfile Is Nothing Then
                g.instrumentProfile.bDisposing = False
            End If
            groups.Add(g)

        End SyncLock
    End Sub

    ''' <summary>
    ''' index must be between 0 and Count, or the List insert throws. The new child gets no
    ''' clearAttributes or profile.
    ''' </summary>
    Public Sub insertChild(ByVal name As String, ByVal index As Integer)
        SyncLock syncObject
            Dim grp As New group(name, Effects)
            grp.Parent = Me
            groups.Insert(index, grp)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Children named in idList come first, in that order. Unknown ids are ignored, and children
    ''' not named keep their previous relative order at the end.
    ''' </summary>
    Public Sub reorderChildren(ByVal idList As List(Of Guid))
        SyncLock syncObject
            Dim findOrder As New List(Of group)

            For Each idValue As Guid In idList


                For Each grp As group In groups
                    If grp.id = idValue Then
                        findOrder.Add(grp)
                    End If


                Next

            Next

            For Each grp As group In groups
                If Not findOrder.Contains(grp) Then
                    findOrder.Add(grp)
                End If
            Next
            groups = findOrder

        End SyncLock

    End Sub
    ''' <summary>
    ''' Sends the child's profile its disposing output before unlinking the child.
    ''' </summary>
    Public Sub removeChild(ByVal index As Integer)
        SyncLock syncObject
            groups(index).clearProfileData()

            groups.RemoveAt(index)

        End SyncLock
    End Sub

    Public Sub removeChild(ByVal g As group)
        SyncLock syncObject
            g.clearProfileData()
            groups.Remove(g)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Walks backwards so RemoveAt does not shift unvisited items, and empties each child's subtree
    ''' before flagging and dropping the child.
    ''' </summary>
    Public Sub removeChildren()
        'perform a single iteration through all the elements, deallocation all profiles until there are no more children
        SyncLock syncObject
            For i As Integer = groups.Count - 1 To 0 Step -1
                groups(i).removeChildren()
                groups(i).clearProfileData()
                groups.RemoveAt(i)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Flags the profile as disposing and runs one output pass with that flag set. The profile and
    ''' its data stay attached.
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
    ''' The parent's list is scanned by reference to find this node's index. Children are removed
    ''' afterwards; their Parent still points here, so each one finds itself in this node's list. A
    ''' root only removes its children.
    ''' </summary>
    Public Sub remove()
        If Not IsNothing(Parent) Then
            For i As Integer = Parent.getChildCount - 1 To 0 Step -1
                If Parent.getChild(i) Is Me Then

                    clearProfileData()
                    Parent.removeChild(i)

                    If groups.Count > 0 Then
                        For n As Integer = groups.Count - 1 To 0 Step -1
                            groups(n).remove()

                        Next

                    End If

                    Exit Sub
                End If
            Next
        Else
            If groups.Count > 0 Then
                For n As Integer = groups.Count - 1 To 0 Step -1
                    groups(n).remove()

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Direct children get their disposing output before the list is emptied.
    ''' </summary>
    Public Sub clearChildren()

        SyncLock syncObject
            For i As Integer = 0 To groups.Count - 1
                groups(i).clearProfileData()
            Next

            groups.Clear()
        End SyncLock
    End Sub
    Public Function getChildCount() As Integer
        SyncLock syncObject
           
            Return groups.Count
        End SyncLock
    End Function

End Class
