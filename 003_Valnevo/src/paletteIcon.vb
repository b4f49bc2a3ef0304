''' <summary>
''' Palette buttons are grouped, hit-tested against a point, and saved as name/value pairs. A group
''' checks its own bounds first, then returns the first button that is not being dragged and whose
''' bounds contain the point. Saved state is one "Group" entry followed by one "Palette" GUID entry
''' per button, so entry order ties each palette to its group.
''' </summary>
Public Class paletteGroup
    Public name As String
    Public palettes As List(Of paletteButton)
    Public bounds As Rectangle
    Public selected As Boolean = False
    Public dragging, startDrag As Boolean

    Public Sub New()
        palettes = New List(Of paletteButton)
    End Sub

    Public Sub New(ByVal name As String)
        Me.name = name
        palettes = New List(Of paletteButton)
    End Sub

    ''' <summary>
    ''' isHit can be True while hitButton stays Nothing, when the point is inside the group but on
    ''' no idle button.
    ''' </summary>
    Public Function hitTest(ByVal pt As Point) As hitTestReturn
        Dim rtn As New hitTestReturn
        If bounds.Contains(pt) Then
            rtn.isHit = True
            For Each p In palettes
                If p.dragging = False Then
                    If p.button.Bounds.Contains(pt) Then
                        rtn.hitButton = p
                        Return rtn
                    End If
                End If
            Next
        End If
        Return rtn
    End Function

    Structure hitTestReturn
        Dim isHit As Boolean
        Dim hitButton As paletteButton
    End Structure

    Public Sub getState(ByVal state As List(Of Container.nameValuePair))
        Dim s As New Container.nameValuePair
        s.name = "Group"
        ' The name is XML-escaped before it is stored.
        s.value = System.Security.SecurityElement.Escape(name)
        state.Add(s)
        For Each pb In palettes
            pb.getState(state)
        Next
    End Sub

End Class

Public Class paletteButton
    Public button As ButtonControl
    Public pPalette As Guid
    Public dragging, startDrag As Boolean
    Public parent As paletteGroup

    Public Sub New(ByVal p As paletteGroup)
        parent = p
    End Sub

    Public Sub getState(ByVal state As List(Of Container.nameValuePair))
        Dim s As New Container.nameValuePair
        s.name = "Palette"
        s.value = pPalette.ToString
        state.Add(s)
    End Sub

End Class
