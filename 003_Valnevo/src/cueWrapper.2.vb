''' <summary>
''' Gives scripts access to the show's cue lists through showData, addressing each cue by a
''' comma-separated path of child indexes starting from the current root cue list. getCue resolves
''' these paths. When it returns Nothing because a segment is not numeric or is out of range, the
''' setters and addCue do nothing and report nothing.
''' </summary>
Public Class cueWrapper

    Dim showManager As showData


    Public Sub New(ByVal sm As showData)
        showManager = sm
    End Sub

    Public Function getCuelistLength() As Double
        Return showManager.cues.getLength()
    End Function

    Public Function getCuelistCount() As Integer
        Return showManager.getCuelistCount()
    End Function

    Public Function getCuelistIndex() As Integer
        Return showManager.index
    End Function

    ''' <summary>
    ''' Indexes at or above the count are ignored. A valid index is turned into a name, because
    ''' showData selects cue lists by name.
    ''' </summary>
    Public Sub selectCuelist(ByVal index As Integer)
        If index < getCuelistCount() Then
            showManager.selectCuelist(showManager.getCuelistName(index))
        End If
    End Sub


    ''' <summary>
    ''' An empty parentPath adds the cue directly under the root cue list.
    ''' </summary>
    Public Sub addCue(ByVal name As String, ByVal time As Double, ByVal parentPath As String, ByVal rebuildTracking As Boolean)

        Dim c As cue = Me.getCue(parentPath)

        If Not IsNothing(c) Then
            showManager.addCue(name, time, c, rebuildTracking)
        End If
    End Sub

    Public Sub setFadeIn(ByVal length As Double, ByVal cuePath As String)
        Dim c As cue = Me.getCue(cuePath)
        If Not IsNothing(c) Then
            c.setFadeIn(length)
        End If
    End Sub

    Public Sub setFadeOut(ByVal length As Double, ByVal cuePath As String)
        Dim c As cue = Me.getCue(cuePath)
        If Not IsNothing(c) Then
            c.setFadeOut(length)
        End If
    End Sub

    Public Sub setCueLength(ByVal length As Double, ByVal cuePath As String)

        Dim c As cue = Me.getCue(cuePath)
        If Not IsNothing(c) Then

            ' With beats enabled the value is halved before it is stored, so a length of 8 reaches
            ' setLength as 4.
            If showManager.cues.beatsEnabled Then
                'Represents beats
                length /= 2
            End If

            c.setLength(length)
        End If
    End Sub

    Public Sub setFollowCue(ByVal cuePath As String)
        Dim c As cue = Me.getCue(cuePath)
        If Not IsNothing(c) Then
            c.setCueType(cue.cueTypes.Follow)
        End If
    End Sub

    Public Sub setHoldCue(ByVal cuePath As String)
        Dim c As cue = Me.getCue(cuePath)
        If Not IsNothing(c) Then
            c.setCueType(cue.cueTypes.Hold)
        End If
    End Sub

    ''' <summary>
    ''' Walks down from showManager.cues one child per segment: the path 2,0 takes child 2 of the
    ''' root, then child 0 of that cue. An empty path returns the root itself. A non-numeric
    ''' segment, or an index not below the current child count, returns Nothing.
    ''' </summary>
    Private Function getCue(ByVal cuePath As String) As cue

        Dim c As cue = showManager.cues

        If cuePath.Length > 0 Then
            Dim indexPath As String() = cuePath.Split(","c)


            'Step through index path to find cue
            For index = 0 To indexPath.Count() - 1
                If IsNumeric(indexPath(index)) Then
                    Dim i = CInt(indexPath(index))
                    If c.getChildCount > i Then
                        c = c.getChild(CInt(indexPath(index)))
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Next
        End If

        Return c


    End Function

End Class
