''' <summary>
''' Plays a sequence of timed steps, each holding attribute values per group, and reports the
''' blended values at a given point in the sequence. masterSteps is the authored list, and
''' setInputValues builds the play order in steps from it according to mode: straight, bounced back
''' and forth, or shuffled. That call also turns progress into a time and stores the current and
''' next step indexes. getValues then reads those indexes to produce one group's attributes,
''' cross-fading toward the next step during the current step's fade-out and scaling by influence,
''' so setInputValues must run before getValues. save writes masterSteps to a file, and convertSteps
''' rewrites numeric attribute types from version 0 data into names.
''' </summary>
Public Class stepEffectCore

    Enum stepModes
        Once
        Repeat
        Bounce
        Random
    End Enum

    Private _mode As stepModes = stepModes.Repeat '0=once;1=repeat;2=bounce;3=random
    ''' <summary>
    ''' Setting the mode resets the Once latch. Outside edit mode it also empties steps, so the next
    ''' setInputValues rebuilds the play order for the new mode.
    ''' </summary>
    Public Property mode As stepModes
        Get
            Return _mode
        End Get
        Set(value As stepModes)
            _mode = value
            playedOnce = False
            If Not EditMode Then steps.Clear()
        End Set
    End Property

    ''' <summary>
    ''' steps is the derived play order and can list a master step more than once, as in Bounce or
    ''' Random; masterSteps is the authored list that is edited and saved.
    ''' </summary>
    Public steps As New List(Of effectStep)
    Public masterSteps As New List(Of effectStep)
    Public length As Double
    Private time As Double

    Private _editMode As Boolean = False
    ''' <summary>
    ''' In edit mode a mode change keeps steps, and getValues returns a step's raw values with no
    ''' fade and no influence scaling.
    ''' </summary>
    Public Property EditMode As Boolean
        Get
            Return _editMode
        End Get
        Set(value As Boolean)
            _editMode = value
            playedOnce = False
        End Set
    End Property

    Public duration As Double

    ''' <summary>
    ''' Multiplier for every output value outside edit mode; each setInputValues call replaces it.
    ''' </summary>
    Private influence As Double = 1

    Private bReverse As Boolean

    Private playedOnce As Boolean = False
    Private lastIndex As Integer = -1
    ''' <summary>
    ''' Step count recorded when Bounce or Random last built their order. A different current count
    ''' forces a rebuild, for example when steps was cleared to 0 or refilled by copyMasterSteps.
    ''' </summary>
    Private lastStepCount As Integer = 0

    Private rnd As New Random
    Private bEnd As Boolean = False

    Public Sub updateDuration()
        duration = getDuration()
    End Sub

    Public Sub addStep(grps As List(Of groupData), length As Double, fadeIn As Double, fadeOut As Double, name As String)
        ' Clearing steps forces the next setInputValues to rebuild the order. copyMasterSteps
        ' compares only counts, so without the clear a changed list could go unnoticed.
        masterSteps.Add(New effectStep(grps, length, fadeOut, name))
        duration = getDuration()
        steps.Clear()
    End Sub

    Public Sub removeStep(index As Integer)
        ' Only an index below Count removes a step. Clearing steps forces the play order to be
        ' rebuilt from the shortened list.
        If masterSteps.Count > index Then
            masterSteps.RemoveAt(index)
            duration = getDuration()
            steps.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Sums the play order in steps rather than masterSteps, and gives 0 when steps is empty;
    ''' lengths 2,3,1 give 6.
    ''' </summary>
    Public Function getDuration() As Double
        Dim out As Double
        For i = 0 To steps.Count - 1
            out += steps(i).length
        Next

        Return out
    End Function

    ''' <summary>
    ''' Returns the end time of step index, the sum of lengths 0 through index: lengths 2,3,1 with
    ''' index 1 give 5. An index of -1 gives 0.
    ''' </summary>
    Public Function getDuration(ByVal index As Integer) As Double
        Dim out As Double
        If steps.Count = 0 Then Return 0
        For i = 0 To index
            out += steps(i).length
        Next
        Return out
    End Function

    ''' <summary>
    ''' Copies masterSteps into the play order when their counts differ.
    ''' </summary>
    Private Sub copyMasterSteps()
        If steps.Count <> masterSteps.Count Then
            steps.Clear()
            For Each item In masterSteps
                steps.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' progress is a fraction of the whole play order: with lengths 2,3,1, progress 0.5 gives time
    ''' 3, which falls in step 1. The call leaves time, index and nextIndex set for getValues.
    ''' </summary>
    Public Sub setInputValues(ByVal progress As Double, ByVal influence As Double, Optional absolute As Boolean = False)

        duration = getDuration()
        time = progress * duration
        Me.influence = influence

        If EditMode Then
            copyMasterSteps()
            ' nextIndex is not updated here because getValues ignores it in edit mode.
            index = getStepIndex(time)
        Else
            Select Case mode
                Case stepModes.Once
                    ' The order is also rebuilt after latching if steps was emptied or its count
                    ' no longer matches masterSteps.
                    If Not playedOnce Or steps.Count <> masterSteps.Count Then
                        copyMasterSteps()
                        index = getStepIndex(time)
                        If index < steps.Count - 1 Then
                            nextIndex = index + 1
                        Else
                            nextIndex = index
                            ' Pins time to the start of the last step and latches playedOnce. With
                            ' lengths 2,3,1 that is 5. Later calls hold the last step until mode
                            ' or EditMode is set or a step is added or removed.
                            time = getDuration(index - 1)
                            playedOnce = True
                        End If
                    Else
                        ' Once latched, playback stays on the last step.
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
                    ' A time at or past the total falls back to step 0 in getStepIndex, so it is
                    ' beyond that step's end and restarts at 0. With lengths 2,3,1, time 6 gives
                    ' index 0, and 6 > 2 resets time.
                    If time > getDuration(index) Then
                        time = 0
                    End If
                Case stepModes.Bounce
                    If masterSteps.Count > 1 Then
                        ' The order is rebuilt only when steps is empty or its count differs from
                        ' the count recorded at the last build.
                        If steps.Count = 0 Or lastStepCount <> steps.Count Then
                            steps.Clear()
                            For Each item In masterSteps
                                steps.Add(item)
                            Next
                            If masterSteps.Count > 2 Then
                                ' Appends the inner steps in reverse, so masters A B C D become A
                                ' B C D C B. The endpoints are not repeated, and the wrap of
                                ' nextIndex to 0 continues the bounce. With two masters the order
                                ' stays A B.
                                For i = masterSteps.Count - 2 To 1 Step -1
                                    steps.Add(masterSteps(i))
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
                        ' With one step or none there is nothing to bounce, so step 0 is held and
                        ' blends into itself. With no steps, getValues returns Nothing.
                        index = 0
                        nextIndex = 0
                    End If
                Case stepModes.Random
                    If masterSteps.Count > 1 Then
                        If steps.Count = 0 Or lastStepCount <> steps.Count Then
                            steps.Clear()
                            ' Builds (count-1)*10+1 entries, so 3 masters give 21.
                            For i = 0 To (masterSteps.Count - 1) * 10
                                Dim x = rnd.Next(0, masterSteps.Count)
                                If steps.Count > 0 Then
                                    ' Re-rolls until the pick's id differs from the previous
                                    ' entry's, so adjacent entries never repeat a step.
                                    While masterSteps(x).id = steps(steps.Count - 1).id
                                        x = rnd.Next(0, masterSteps.Count)
                                    End While
                                End If
                                steps.Add(masterSteps(x))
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
    ''' Returns the step whose half-open range from its start to start plus length contains t. Past
    ''' the end it falls through to 0. With lengths 2,3,1, t=2 gives 1 and t=6 gives 0.
    ''' </summary>
    Private Function getStepIndex(t As Double) As Integer
        Dim threshold As Double
        For i = 0 To steps.Count - 1
            If t >= threshold And t < threshold + steps(i).length Then Return i
            threshold += steps(i).length
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Written by setInputValues and read by getValues.
    ''' </summary>
    Private index As Integer
    Private nextIndex As Integer

    ''' <summary>
    ''' Reused between calls. getValues returns this cleared instance when neither step has
    ''' attributes for the group; otherwise it replaces it with a new one.
    ''' </summary>
    Private out As New effectAttributes(New List(Of Integer))
    ''' <summary>
    ''' Returns Nothing when index is out of range or the current step has no attributes for
    ''' groupID.
    ''' </summary>
    Public Function getValues(ByVal groupID As Guid) As effectAttributes
        out.Clear()

        If steps.Count > index And index > -1 Then

            Dim attributes As AttributeList = steps(index).getGroupAttributes(groupID)
            If Not IsNothing(attributes) Then

                Dim t As Double

                If Not bReverse Then
                    ' t is the time since the current step began. With lengths 2,3,1 and time 4 in
                    ' step 1, t = 4 - (5 - 3) = 2.
                    t = time - (getDuration(index) - steps(index).length)
                Else
                    t = time - (getDuration(index) - steps(index).length)
                End If

                If EditMode Then

                    out = New effectAttributes(attributes.getTypeList)
                    For i = 0 To attributes.getAttributeCount - 1
                        Dim aType As Integer = attributes.getAttributeByIndex(i).type
                        Dim val As Integer = attributes.getAttributeByIndex(i).value
                        If attributes.getAttributeByIndex(i).overrideEnabled Then
                            out.getAttribute(aType).blendingMode = effectAttributeData.blendMode.mix
                        End If
                        out.getAttribute(aType).value = val
                    Next

                Else

                    Dim strength As Double = 1
                    ' strength stays 1 until the last fadeOut seconds of the step, then rises from
                    ' 0 toward 1. With length 4, fadeOut 1 and t 3.5, strength is (3.5 - 3) / 1 =
                    ' 0.5.
                    If (steps(index).length - steps(index).fadeOut) < t Then
                        strength = (t - (steps(index).length - steps(index).fadeOut)) / steps(index).fadeOut
                    End If
                    ' nextIndex was set by setInputValues; it is the wrap target or, at the end of
                    ' Once, the same step.
                    Dim nextAttributes = steps(nextIndex).getGroupAttributes(groupID)

                    If attributes.getAttributeCount > 0 Then

                        out = New effectAttributes(attributes.getTypeList)

                        For i = 0 To attributes.getAttributeCount - 1
                            Dim aType As Integer = attributes.getAttributeByIndex(i).type
                            Dim val As Integer = attributes.getAttributeByIndex(i).value
                            If strength <> 1 Then
                                Dim val2 As Integer = 0
                                If Not IsNothing(nextAttributes) Then
                                    val2 = nextAttributes.getAttribute(aType).value
                                End If
                                ' Attributes that are 0 in both steps are left as constructed.
                                If val <> 0 Or val2 <> 0 Then
                                    ' Moves val toward val2 by strength: val 200, val2 100 and
                                    ' strength 0.5 give it 50 and o 150, before influence scaling.
                                    ' Doubles are converted to Integer on assignment.
                                    Dim it As Integer = (val - val2) * strength
                                    Dim o As Integer = val - it
                                    out.getAttribute(aType).value = o * influence
                                    ' Either step's override switches the output to mix blending.
                                    If attributes.getAttributeByIndex(i).overrideEnabled Or (Not nextAttributes Is Nothing AndAlso nextAttributes.getAttribute(aType).overrideEnabled) Then out.getAttribute(aType).blendingMode = effectAttributeData.blendMode.mix
                                End If
                            Else
                                If attributes.getAttributeByIndex(i).overrideEnabled Then
                                    out.getAttribute(aType).blendingMode = effectAttributeData.blendMode.mix
                                End If
                                out.getAttribute(aType).value = val * influence
                            End If
                        Next

                    ElseIf (Not nextAttributes Is Nothing AndAlso nextAttributes.getAttributeCount > 0) And strength <> 1 Then
                        ' The current step has the group but no attributes, so the next step's
                        ' values fade in from 0: 200 at strength 0.25 gives 50.
                        out = New effectAttributes(nextAttributes.getTypeList)
                        Dim val As Integer = 0
                        For i = 0 To nextAttributes.getAttributeCount - 1
                            Dim aType As Integer = nextAttributes.getAttributeByIndex(i).type
                            Dim o1 As Integer = nextAttributes.getAttributeByIndex(i).value
                            Dim o2 As Integer = o1 * strength
                            Dim o3 As Integer = o2
                            out.getAttribute(aType).value = o3 * influence
                            If nextAttributes.getAttributeByIndex(i).overrideEnabled Or nextAttributes.getAttribute(aType).overrideEnabled Then
                                out.getAttribute(aType).blendingMode = effectAttributeData.blendMode.mix
                            End If
                        Next
                    End If
                End If

                Return out
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Counts each group ID once across all master steps, however many steps use it.
    ''' </summary>
    Public Function getGroupCount() As Integer

        Dim out As New List(Of Guid)

        For Each item In masterSteps
            For Each grp In item.groups
                If Not out.Contains(grp.groupID) Then
                    out.Add(grp.groupID)
                End If
            Next
        Next

        Return out.Count
    End Function

    ''' <summary>
    ''' Saves masterSteps, not the derived order, so a bounced or shuffled order is rebuilt after
    ''' loading. The path is appended to App_Data(), and an existing file is overwritten.
    ''' </summary>
    Public Sub save(path As String)

        Dim build As New Text.StringBuilder
        build.AppendLine("<stepEffect>")
        build.AppendLine("<version>" & versionNum & "</version>")
        build.AppendLine("<mode>" & mode & "</mode>")
        build.AppendLine("<steps>")
        For Each item In masterSteps
            item.save(build)
        Next
        build.AppendLine("</steps>")
        build.AppendLine("</stepEffect>")

        My.Computer.FileSystem.WriteAllText(App_Data() & path, build.ToString, False)

    End Sub

    Private Function convertSteps(ByVal data As String, ByVal stepVersion As Double) As String
        If stepVersion = 0 Then
            ' Each pattern includes the closing tag, so the number 1 does not match 10 through 19
            ' and the order of replacements does not matter.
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
