''' <summary>
''' Represents a group.
''' </summary>
''' <remarks>
''' Fixture groups are to be used as ways to organize groups of Fixtures.
''' </remarks>
Public Class groupData : Implements ICloneable
    ''' <summary>
    ''' A unique identifier of this group.
    ''' </summary>
    Public groupID As Guid
    ''' <summary>
    ''' The attributes for the group.
    ''' </summary>
    Public attributes As AttributeList
    ''' <summary>
    ''' The ID's of the palettes associated with this group.
    ''' </summary>
    Public palettes As List(Of Guid) = New List(Of Guid)()
    ''' <summary>
    ''' The name of this group.
    ''' </summary>
    Public groupName As String

    ''' <summary>
    ''' Basic constructor for a fixture group.
    ''' </summary>
    ''' <param name="types">A list of attribute types this group will use.</param>
    ''' <param name="initialize">Whether to initialize this group's attributes. If you're planning on copying
    ''' another group's attributes into this one, set it to False and avoid the performance hit.</param>
    Sub New(ByVal types As List(Of Integer), Optional ByVal initialize As Boolean = True)
        ' With initialize False, attributes stays Nothing until the caller assigns it. clear() and
        ' any reader of attributes need it set first.
        If initialize Then
            attributes = New AttributeList(types)
        End If
    End Sub

    ''' <summary>
    ''' Resets this group to defaults.
    ''' </summary>
    Public Sub clear()
        groupID = New Guid
        attributes.Clear()
        palettes.Clear()
        groupName = ""
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone is shallow, so the copy shares the same attributes and palettes objects.
        ' Changes to either show in both groups.
        Return Me.MemberwiseClone()
    End Function
End Class
