''' <summary>
''' Gives scripts access to the cue lists of a ShowData. Scripts can read counts and lengths, choose
''' the active list, add cues, cue lists and audio, and edit the fade, length and type of a single
''' cue. Cues are addressed by a comma-separated index path that getCue resolves from the root cue.
''' Any edit on a path that does not resolve is silently ignored.
''' </summary>
Public Class CueWrapper
    Private showManager As ShowData
    Sub New(ByVal sm As ShowData)
        showManager = sm
    End Sub

    Public Function getCuelistLength() As Double
        Return showManager.cues.getLength
    End Function

    Public Function getCueCount() As Integer
        Return showManager.cues.getChildCount
    End Function

    Public Function getCuelistCount() As Integer
        Return showManager.getCuelistCount
    End Function

    Public Function getCuelistIndex() As Integer
        Return showManager.index
    End Function

    Public Sub selectCuelist(ByVal index As Integer)
        ' Indexes at or past the cuelist count are ignored; the index is turned into a name
        ' because selectCuelist is called by name.
        If index < getCuelistCount() Then
            showManager.selectCuelist(showManager.getCuelistName(index))
        End If
    End Sub

    Public Sub addAudio(ByVal path As String, ByVal time As Double)
        showManager.audioTracks.Add(New CSCoreAudioProvider(path, showManager, time))
        ' The sweep runs backwards so RemoveAt does not shift entries still to be checked. It also
        ' disposes and drops the track just added if that track is flagged isInvalid.
        For t = showManager.audioTracks.Count - 1 To 0 Step -1
            If showManager.audioTracks(t).isInvalid Then
                showManager.audioTracks(t).Dispose()
                showManager.audioTracks.RemoveAt(t)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A parentPath of "" adds the cue directly under the root cue list.
    ''' </summary>
    Public Sub addCue(ByVal name As String, ByVal time As Double, ByVal parentPath As String, ByVal rebuildTracking As Boolean)
        Dim parent As Cue = getCue(parentPath)
        If Not IsNothing(parent) Then
            showManager.addCue(name, time, parent, rebuildTracking)
        End If
    End Sub


    Public Sub setFadeIn(ByVal length As Double, ByVal cuePath As String)
        Dim cue As Cue = getCue(cuePath)
        If Not IsNothing(cue) Then
            cue.setFadeIn(length)
        End If
    End Sub

    Public Sub setFadeOut(ByVal length As Double, ByVal cuePath As String)
        Dim cue As Cue = getCue(cuePath)
        If Not IsNothing(cue) Then
            cue.setFadeOut(length)
        End If
    End Sub

    Public Sub setCueLength(ByVal length As Double, ByVal cuePath As String)
        Dim cue As Cue = getCue(cuePath)
        If Not IsNothing(cue) Then
            If showManager.cues.beatsEnabled Then
                ' With beats enabled, the given length is halved before it is stored, so a length
                ' of 8 is stored as 4.
                length = length / 2
            End If
            cue.setLength(length)
        End If
    End Sub

    Public Sub setFollowCue(ByVal cuePath As String)
        Dim cue As Cue = getCue(cuePath)
        If Not IsNothing(cue) Then
            cue.setCueType(Cue.cueTypes.Follow)
        End If
    End Sub

    Public Sub setHoldCue(ByVal cuePath As String)
        Dim cue As Cue = getCue(cuePath)
        If Not IsNothing(cue) Then
            cue.setCueType(Cue.cueTypes.Hold)
        End If
    End Sub

    Public Sub addCueList(ByVal name As String)
        showManager.addCuelist(name)
    End Sub

    Public Function isDuplicateCueListName(ByVal name As String) As Boolean
        ' Tests only whether a file named after the list exists under App_Data show\cues, nothing
        ' else.
        Return My.Computer.FileSystem.FileExists(Common.App_Data() & "show\cues\" & name & ".xml")
    End Function

    ''' <summary>
    ''' A path of "" returns the root cue, while "2,0" walks to child 2 of the root and then to that
    ''' cue's child 0. A non-numeric part, or an index at or beyond the child count, returns
    ''' Nothing.
    ''' </summary>
    Private Function getCue(cuePath As String) As Cue
        Dim cue As Cue = showManager.cues
        If cuePath.Length > 0 Then
            Dim giantChain() As String = cuePath.Split(","c)
            For i = 0 To giantChain.Count - 1
                If IsNumeric(giantChain(i)) Then
                    Dim index As Integer = CInt(giantChain(i))
                    If cue.getChildCount() > index Then
                        cue = cue.getChild(CInt(giantChain(i)))
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Next
        End If
        Return cue
    End Function

End Class
