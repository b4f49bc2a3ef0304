' Runs a step-based effect: an authored list of steps, each holding attribute values per group, is
' expanded into a playback sequence according to a mode and sampled at a normalized progress.
' Callers first call setInputValues with progress and influence, which rebuilds the sequence when
' needed and picks the current and next step. They then call getValues once per group to get that
' step's attributes, crossfaded toward the next step during the step's fade-out tail. Steps are
' persisted as XML by save and Load, and Load upgrades files that store attribute types as numbers
' and then re-saves them.
Imports System.Xml
Imports ValneVo._2Dgraphics



''' <summary>
''' Bundles a cue with its markers and audio providers; the lists are stored by reference, not
''' copied.
''' </summary>
Public Class cueDataContainer
    Public cues As Cue
    Public markers As List(Of CommandMarker)
    Public audio As List(Of AudioProvider)
    Public Sub New(c As Cue, m As List(Of CommandMarker), a As List(Of AudioProvider))
        cues = c
        markers = m
        audio = a
    End Sub
End Class


''' <summary>
''' Keeps masterSteps as the authored order and steps as the derived playback sequence; every public
''' entry that changes the authored list or mode clears steps so the next setInputValues rebuilds
''' it.
''' </summary>
Public Class StepEffectCore
    ''' <summary>
    ''' Picks how masterSteps is expanded into the playback list: Once plays through and holds the
    ''' last step, Repeat loops, Bounce plays forward then back, and Random shuffles.
    ''' </summary>
    Enum stepModes
        Once
        Repeat
        Bounce
        Random
    End Enum
    Private _mode As stepModes = stepModes.Repeat
    ''' <summary>
    ''' Changing the mode re-arms Once playback and, outside edit mode, empties the playback list so
    ''' it is rebuilt for the new mode on the next setInputValues.
    ''' </summary>
    Public Property mode As stepModes
        Get
            Return _mode
        End Get
        Set(value As stepModes)
            _mode = value
            playedOnce = False
            If EditMode = False Then
                steps.Clear()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Playback sequence that getStepIndex, getDuration and getValues index into; it may repeat
    ''' entries from masterSteps (Bounce, Random) and is empty until setInputValues fills it.
    ''' </summary>
    Public steps As New List(Of effectStep)

    Public masterSteps As New List(Of effectStep)

    Public length As Double
    ''' <summary>
    ''' Position in seconds within the playback list, set from progress times duration and sometimes
    ''' reset to 0 or to a step's start by setInputValues.
    ''' </summary>
    Private time As Double
    Private _editMode As Boolean = False
    Public Property EditMode As Boolean
        Get
            Return _editMode
        End Get
        Set(value As Boolean)
            _editMode = value
            playedOnce = False
        End Set
    End Property
    ''' <summary>
    ''' Summed from the playback list, not from masterSteps, so it is 0 while that list is empty.
    ''' </summary>
    Public duration As Double
    ''' <summary>
    ''' Multiplier applied to every non-edit-mode output value in getValues.
    ''' </summary>
    Private influence As Double = 1
    Private bReverse As Boolean
    Public Sub updateDuration()
        duration = getDuration()
    End Sub
    ''' <summary>
    ''' Set once Once mode reaches its last step; the mode and EditMode setters clear it so playback
    ''' starts over.
    ''' </summary>
    Private playedOnce As Boolean = False
    Private lastIndex As Integer = -1
    ''' <summary>
    ''' Count of the last Bounce or Random sequence built, compared with steps.Count to detect that
    ''' the list was cleared or replaced and must be rebuilt.
    ''' </summary>
    Private lastStepCount As Integer = 0
    ''' <summary>
    ''' Duration is computed before the playback list is cleared, so it reflects the old list until
    ''' the next setInputValues.
    ''' </summary>
    Public Sub addStep(grps As List(Of GroupData), length As Double, fadeIn As Double, fadeOut As Double, name As String)
        masterSteps.Add(New effectStep(grps, length, fadeOut, name))
        duration = getDuration()
        steps.Clear()
    End Sub
    ''' <summary>
    ''' An index at or beyond the count is ignored.
    ''' </summary>
    Public Sub removeStep(index As Integer)
        If masterSteps.Count > index Then
            masterSteps.RemoveAt(index)
            duration = getDuration()
            steps.Clear()
        End If

    End Sub
    ''' <summary>
    ''' Total length of the playback list, e.g. step lengths 2, 3 and 5 give 10.
    ''' </summary>
    Public Function getDuration() As Double
        Dim l As Double
        For n = 0 To steps.Count - 1
            l += steps(n).length
        Next
        Return l
    End Function
    ''' <summary>
    ''' Returns the end time of step index, summing lengths 0 through index inclusive; with lengths
    ''' 2, 3, 5 and index 1 it gives 5. An index of -1 gives 0, which callers use as the start of
    ''' step 0.
    ''' </summary>
    Public Function getDuration(index As Integer) As Double
        Dim n As Integer
        Dim l As Double
        If steps.Count = 0 Then Return 0
        For n = 0 To index

            l += steps(n).length

        Next

        Return l
    End Function
    Private rnd As New Random
    Private bEnd As Boolean = False

    Private index As Integer
    Private nextIndex As Integer

    ''' <summary>
    ''' Copies masterSteps into the playback list when their counts differ. Only the counts are
    ''' compared: an edit that keeps the count leaves the playback list as it is.
    ''' </summary>
    Private Sub copyMasterSteps()
        If steps.Count <> masterSteps.Count Then
            steps.Clear()
            For Each stp In masterSteps
                steps.Add(stp)
            Next
        End If
    End Sub

    Public Sub setInputValues(progress As Double, influence As Double, Optional absolute As Boolean = False)

        ' Duration comes from the current playback list before any rebuild below, so on the first
        ' call after a clear it is 0 and time becomes 0.
        Me.duration = getDuration()
        Me.time = progress * duration
        Me.influence = influence
        If EditMode Then
            copyMasterSteps()
            index = getStepIndex(time)
        Else

            Select Case mode
                Case stepModes.Once
                    If Me.playedOnce = False Then
                        copyMasterSteps()
                        index = getStepIndex(time)
                        ' On the last step Once pins time to that step's start and marks playback
                        ' done; later calls just hold the last step.
                        If index < steps.Count - 1 Then
                            nextIndex = index + 1
                        Else
                            nextIndex = index
                            time = getDuration(index - 1)
                            playedOnce = True
                        End If
                    Else
                        copyMasterSteps()
                        index = steps.Count - 1
                        nextIndex = index
                    End If

                Case stepModes.Repeat
                    copyMasterSteps()
                    index = getStepIndex(time)
                    If index < steps.Count - 1 Then
                        nextIndex = index + 1
                    Else
                        nextIndex = 0
                    End If
                    ' Time past the end of the whole list makes getStepIndex fall back to 0, and
                    ' this catches it. With lengths 2 and 3 and progress 1, time 5 gives index 0,
                    ' and since getDuration(0) is 2, time resets to 0.
                    If time > getDuration(index) Then
                        time = 0
                    End If
                Case stepModes.Bounce
                    If masterSteps.Count > 1 Then
                        ' Rebuilds when the list is empty or its size no longer matches the
                        ' sequence built last time.
                        If steps.Count = 0 Or lastStepCount <> steps.Count Then
                            steps.Clear()
                            For Each stp In masterSteps
                                steps.Add(stp)
                            Next
                            ' Appends the interior steps in reverse so the ends are not doubled:
                            ' A, B, C, D becomes A, B, C, D, C, B, while two steps stay A, B.
                            If masterSteps.Count > 2 Then
                                For n = masterSteps.Count - 2 To 1 Step -1
                                    steps.Add(masterSteps(n))
                                Next
                            End If
                            lastStepCount = steps.Count
                        End If

                        index = getStepIndex(time)
                        If index < steps.Count - 1 Then
                            nextIndex = index + 1
                        Else
                            nextIndex = 0
                        End If
                        If time > getDuration(index) Then
                            time = 0
                        End If
                    Else
                        copyMasterSteps()
                        index = 0
                        nextIndex = 0
                    End If


                Case stepModes.Random
                    If masterSteps.Count > 1 Then
                        ' Builds (count - 1) * 10 + 1 random entries, e.g. 21 for three master
                        ' steps.
                        If steps.Count = 0 Or lastStepCount <> steps.Count Then
                            steps.Clear()
                            For n = 0 To (masterSteps.Count - 1) * 10
                                Dim num As Integer = rnd.Next(0, masterSteps.Count)
                                If steps.Count > 0 Then
                                    ' Redraws until the pick's id differs from the previous entry,
                                    ' so no step directly follows itself within the sequence.
                                    Do Until masterSteps(num).id <> steps(steps.Count - 1).id
                                        num = rnd.Next(0, masterSteps.Count)
                                    Loop
                                End If

                                steps.Add(masterSteps(num))

                            Next
                            lastStepCount = steps.Count

                        End If
                        index = getStepIndex(time)
                        If index < steps.Count - 1 Then
                            nextIndex = index + 1
                        Else
                            nextIndex = 0
                        End If
                        If time > getDuration(index) Then
                            time = 0
                        End If
                    Else
                        copyMasterSteps()
                        index = 0
                        nextIndex = 0
                    End If


            End Select

        End If

    End Sub
    ''' <summary>
    ''' Finds the step whose half-open span [start, start + length) holds t. With lengths 2, 3 and
    ''' 5, t = 4 returns 1. Any t outside the list returns 0.
    ''' </summary>
    Private Function getStepIndex(t As Double) As Integer
        Dim l As Double
        For n = 0 To steps.Count - 1
            If t >= l And t < l + steps(n).length Then
                Return n
            Else
                l += steps(n).length
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Shared result object: the next getValues call clears it, so callers must not keep a returned
    ''' value across calls.
    ''' </summary>
    Private out As New effectAttributes(New List(Of Integer))
    ''' <summary>
    ''' Returns Nothing when the current index is out of range or the current step has no entry for
    ''' the group.
    ''' </summary>
    Public Function getValues(groupID As Guid) As effectAttributes
        out.Clear()
        If steps.Count > index And index > -1 Then
            Dim attrs As AttributeList = steps(index).getGroupAttributes(groupID)

            If Not IsNothing(attrs) Then
                Dim progress As Double
                If Not bReverse Then

                    ' Offset of time into the current step, found by subtracting the step's start
                    ' (its end minus its length).
                    progress = time - (getDuration(index) - steps(index).length)
                Else
                    progress = time - (getDuration(index) - steps(index).length)
                End If
                ' Edit mode shows the step's raw values without fading or influence scaling;
                ' overridden attributes get the mix blending mode.
                If EditMode Then

                    out = New effectAttributes(attrs.getTypeList)
                    For n = 0 To attrs.getAttributeCount - 1
                        Dim t As Integer = attrs.getAttributeByIndex(n).type
                        Dim v As Integer = attrs.getAttributeByIndex(n).value
                        If attrs.getAttributeByIndex(n).overrideEnabled Then
                            out.getAttribute(t).blendingMode = effectAttributeData.blendMode.mix
                        End If
                        out.getAttribute(t).value = v
                    Next
                Else
                    Dim fadePercent As Double = 1
                    ' The fade fraction ramps from 0 to 1 across the last fadeOut seconds of the
                    ' step. With length 4, fadeOut 1 and progress 3.5, it is (3.5 - 3) / 1 = 0.5;
                    ' earlier in the step it stays 1.
                    If steps(index).length - steps(index).fadeOut < progress Then
                        fadePercent = (progress - (steps(index).length - steps(index).fadeOut)) / steps(index).fadeOut
                    End If
                    'copy step attributes into out
                    Dim nextAttrs As AttributeList = steps(nextIndex).getGroupAttributes(groupID)
                    If attrs.getAttributeCount > 0 Then

                        out = New effectAttributes(attrs.getTypeList)

                        For n = 0 To attrs.getAttributeCount - 1
                            Dim t As Integer = attrs.getAttributeByIndex(n).type
                            Dim v As Integer = attrs.getAttributeByIndex(n).value
                            If fadePercent <> 1 Then
                                Dim v2 As Integer = 0
                                ' A next step with no entry for this group is treated as fading
                                ' toward 0.
                                If Not IsNothing(nextAttrs) Then v2 = nextAttrs.getAttribute(t).value
                                If v <> 0 Or v2 <> 0 Then
                                    ' Interpolates from v toward v2, rounding to Integer. With v
                                    ' 200, v2 100 and a fraction of 0.5, a is 50 and b is 150,
                                    ' which is then scaled by influence. When both values are 0
                                    ' the attribute keeps its default.
                                    Dim a As Integer = (v - v2) * fadePercent
                                    Dim b As Integer = v - a
                                    out.getAttribute(t).value = b * influence
                                    If attrs.getAttributeByIndex(n).overrideEnabled Or (Not IsNothing(nextAttrs) AndAlso nextAttrs.getAttribute(t).overrideEnabled) Then out.getAttribute(t).blendingMode = effectAttributeData.blendMode.mix
                                End If
                            Else
                                If attrs.getAttributeByIndex(n).overrideEnabled Then out.getAttribute(t).blendingMode = effectAttributeData.blendMode.mix
                                out.getAttribute(t).value = v * influence
                            End If
                        Next

                    ElseIf Not IsNothing(nextAttrs) AndAlso nextAttrs.getAttributeCount > 0 And fadePercent <> 1 Then
                        out = New effectAttributes(nextAttrs.getTypeList)
                        For n = 0 To nextAttrs.getAttributeCount - 1
                            Dim t As Integer = nextAttrs.getAttributeByIndex(n).type
                            Dim v As Integer = nextAttrs.getAttributeByIndex(n).value * fadePercent
                            out.getAttribute(t).value = v * influence
                            If nextAttrs.getAttributeByIndex(n).overrideEnabled Or nextAttrs.getAttribute(t).overrideEnabled Then out.getAttribute(t).blendingMode = effectAttributeData.blendMode.mix
                        Next
                    End If
                End If
                Return out

            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Counts distinct group ids across all master steps, not only the playing ones.
    ''' </summary>
    Public Function getGroupCount() As Integer
        Dim groups As New List(Of Guid)
        For Each stp In masterSteps
            For Each grp In stp.groups
                If Not groups.Contains(grp.groupID) Then
                    groups.Add(grp.groupID)
                End If
            Next
        Next
        Return groups.Count
    End Function
    ''' <summary>
    ''' Writes the mode by its numeric value, which Load converts back, and writes only masterSteps,
    ''' so the derived playback list is never stored.
    ''' </summary>
    Public Sub save(path As String)
        Dim buffer As New Text.StringBuilder
        buffer.AppendLine("<stepEffect>")
        buffer.AppendLine("<version>" & versionNum & "</version>")
        buffer.AppendLine("<mode>" & mode & "</mode>")
        buffer.AppendLine("<steps>")
        For Each stp In masterSteps
            stp.save(buffer)
        Next
        buffer.AppendLine("</steps>")
        buffer.AppendLine("</stepEffect>")

        ' Overwrites the file under App_Data instead of appending.
        My.Computer.FileSystem.WriteAllText(App_Data() & path, buffer.ToString, False)
    End Sub
    Public Sub Load(path As String)
        Try

            Dim fileData As String = My.Computer.FileSystem.ReadAllText(App_Data() & path)
            ' Takes the text between the first version tag and the next '<'. If the tag is
            ' missing, vers stays 0, so the file is treated as the oldest format.
            Dim start As Integer = fileData.IndexOf("<version>") + "<version>".Length
            Dim last As Integer = fileData.IndexOf("<", start)
            Dim vers As Double
            If fileData.IndexOf("<version>") > -1 Then
                vers = fileData.Substring(start, last - start)
            End If
            Dim origL As Integer = fileData.Length
            ' A length change after conversion shows that the file was upgraded; the original
            ' length is kept so the file can be re-saved at the end.
            fileData = convertSteps(fileData, vers)
            Dim reader As New XmlTextReader(New System.IO.StringReader(fileData))
            ' With no resolver the reader does not fetch external resources, and ignoring
            ' whitespace leaves only element text as text nodes.
            reader.XmlResolver = Nothing

            reader.WhitespaceHandling = WhitespaceHandling.None

            Dim currentTag As String = ""

            Dim currentGroups As New List(Of GroupData)
            Dim currentLength As Double
            Dim currentfadeOut As Double
            Dim currentID As Guid
            Dim currentName As String = ""
            Dim currentAttrType As Integer = 0
            ' Each text node is routed by the name of the last start element. groupID, attrType
            ' and value apply to the group most recently opened by a group start tag, so they must
            ' appear inside a group.
            While reader.Read
                If reader.IsStartElement Then
                    currentTag = reader.Name

                End If
                If reader.NodeType = XmlNodeType.Text Then
                    If currentTag = "mode" Then
                        mode = reader.Value

                    ElseIf currentTag = "name" Then
                        currentName = reader.Value
                    ElseIf currentTag = "length" Then
                        currentLength = reader.Value
                    ElseIf currentTag = "fade" Then
                        currentfadeOut = reader.Value
                    ElseIf currentTag = "id" Then
                        currentID = New Guid(reader.Value)
                    ElseIf currentTag = "groupID" Then
                        currentGroups(currentGroups.Count - 1).groupID = New Guid(reader.Value)
                    ElseIf currentTag = "attrType" Then
                        currentAttrType = AttributeRegistry.getIndex(reader.Value)
                        currentGroups(currentGroups.Count - 1).attributes.addAttribute(currentAttrType)
                    ElseIf currentTag = "value" Then
                        ' Loaded values are marked overridden to match save, which only writes
                        ' overridden attributes.
                        currentGroups(currentGroups.Count - 1).attributes.getAttribute(currentAttrType).setValue(reader.Value, 0)
                        currentGroups(currentGroups.Count - 1).attributes.getAttribute(currentAttrType).overrideEnabled = True
                    End If

                Else
                    ' A step start tag begins a fresh group list, so each loaded step owns its own
                    ' list.
                    If reader.IsStartElement Then
                        If reader.Name = "step" Then
                            currentGroups = New List(Of GroupData)
                        ElseIf reader.Name = "group" Then
                            currentGroups.Add(New GroupData(New List(Of Integer), True))
                        End If
                    End If
                    If Not reader.IsStartElement Then

                        If reader.Name = "step" Then
                            ' The step is built on its closing tag, once all its fields are read,
                            ' and its saved id then replaces the new one made by the constructor.
                            ' Steps are appended, and masterSteps is not cleared first.
                            masterSteps.Add(New effectStep(currentGroups, currentLength, currentfadeOut, currentName))
                            masterSteps(masterSteps.Count - 1).id = currentID


                        End If
                    End If
                End If

            End While
            ' Rewrites an upgraded file in the current format, so the conversion happens only once
            ' per file.
            If origL <> fileData.Length Then save(path)
        Catch ex As Exception
            ' Failures are logged and not rethrown; steps added before the error stay in
            ' masterSteps.
            Log.logError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Version 0 files stored attribute types as numeric codes; each known code tag is textually
    ''' replaced by the registry name that Load passes to AttributeRegistry.getIndex. Other versions
    ''' pass through unchanged.
    ''' </summary>
    Private Function convertSteps(data As String, stepVersion As Double) As String
        If stepVersion = 0 Then
            data = data.Replace("<attrType>0</attrType>", "<attrType>Intensity</attrType>")
            data = data.Replace("<attrType>1</attrType>", "<attrType>Pan</attrType>")
            data = data.Replace("<attrType>2</attrType>", "<attrType>Tilt</attrType>")
            data = data.Replace("<attrType>3</attrType>", "<attrType>Color Red</attrType>")
            data = data.Replace("<attrType>4</attrType>", "<attrType>Color Green</attrType>")
            data = data.Replace("<attrType>5</attrType>", "<attrType>Color Blue</attrType>")
            data = data.Replace("<attrType>6</attrType>", "<attrType>Color Wheel Secondary</attrType>")
            data = data.Replace("<attrType>7</attrType>", "<attrType>Strobe</attrType>")
            data = data.Replace("<attrType>8</attrType>", "<attrType>Gobo</attrType>")
            data = data.Replace("<attrType>9</attrType>", "<attrType>Gobo Rotate</attrType>")
            data = data.Replace("<attrType>10</attrType>", "<attrType>Gobo Secondary</attrType>")
            data = data.Replace("<attrType>11</attrType>", "<attrType>Prism</attrType>")
            data = data.Replace("<attrType>12</attrType>", "<attrType>Prism Rotate</attrType>")
            data = data.Replace("<attrType>13</attrType>", "<attrType>Focus</attrType>")
            data = data.Replace("<attrType>14</attrType>", "<attrType>Beam</attrType>")
            data = data.Replace("<attrType>15</attrType>", "<attrType>Zoom</attrType>")
            data = data.Replace("<attrType>16</attrType>", "<attrType>Iris</attrType>")
            data = data.Replace("<attrType>17</attrType>", "<attrType>Frost</attrType>")
            data = data.Replace("<attrType>18</attrType>", "<attrType>Shutter</attrType>")
            data = data.Replace("<attrType>19</attrType>", "<attrType>Pan Tilt Speed</attrType>")
            data = data.Replace("<attrType>20</attrType>", "<attrType>Lamp</attrType>")
            data = data.Replace("<attrType>21</attrType>", "<attrType>Macro</attrType>")
            data = data.Replace("<attrType>22</attrType>", "<attrType>Control</attrType>")

        End If
        Return data
    End Function
End Class
''' <summary>
''' One step of an effect: a length, a fade-out tail, and attribute values per group keyed by group
''' id.
''' </summary>
Public Class effectStep
    Public name As String
    Public id As Guid
    Public groups As New List(Of GroupData)
    Public fadeOut As Double
    Public length As Double
    ''' <summary>
    ''' Stores the given group list by reference and always makes a new id, which Load overwrites
    ''' with the saved one.
    ''' </summary>
    Public Sub New(grps As List(Of GroupData), length As Double, fadeOut As Double, name As String)
        groups = grps
        Me.length = length
        Me.fadeOut = fadeOut
        id = Guid.NewGuid
        Me.name = name
    End Sub
    ''' <summary>
    ''' Linear search by group id; returns the first match, or Nothing if the step has no entry for
    ''' that group.
    ''' </summary>
    Public Function getGroupAttributes(id As Guid) As AttributeList
        For n = 0 To groups.Count - 1
            If groups(n).groupID = id Then

                Return groups(n).attributes
            End If
        Next
        Return Nothing
    End Function
    Public Sub save(str As Text.StringBuilder)
        str.AppendLine("<step>")
        ' The name is escaped for XML text; the reader restores it on Load.
        str.AppendLine("<name>" & Security.SecurityElement.Escape(name) & "</name>")
        str.AppendLine("<id>" & id.ToString & "</id>")
        str.AppendLine("<fade>" & fadeOut & "</fade>")
        str.AppendLine("<length>" & length & "</length>")
        buildGroupSave(str)
        str.AppendLine("</step>")
    End Sub
    ''' <summary>
    ''' Writes attribute types by registry name, not by index, and Load maps the names back with
    ''' AttributeRegistry.getIndex.
    ''' </summary>
    Private Sub buildGroupSave(s As Text.StringBuilder)
        s.AppendLine("<groups>")
        For Each g In groups
            Dim d As AttributeList = g.attributes
            s.AppendLine("<group>")

            s.AppendLine("<groupID>" & g.groupID.ToString & "</groupID>")
            For n = 0 To d.getAttributeCount - 1
                Dim attr As String = AttributeRegistry.getName(d.getAttributeByIndex(n).type)
                ' Only overridden attributes are written, so a group with none saves just its id.
                If d.getAttributeByIndex(n).overrideEnabled Then
                    s.AppendLine("<attribute>")
                    s.AppendLine("<attrType>" & attr & "</attrType>")
                    s.AppendLine("<value>" & d.getAttributeByIndex(n).value & "</value>")
                    s.AppendLine("</attribute>")
                End If
            Next
            s.AppendLine("</group>")
            d = Nothing
        Next
        s.AppendLine("</groups>")

    End Sub

End Class
