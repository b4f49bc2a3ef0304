''' <summary>
''' Abstract base for a device that owns a set of Bindables, carrying its direction, its display
''' name and a Bindables list that starts empty. Subclasses fill the list in their constructors and
''' implement Unregister to release those Bindables and the device behind them. BindingRegistry
''' calls Unregister on every source before it clears or rebuilds its source list.
''' </summary>
Public MustInherit Class BindingSource
    Public Enum SourceTypes
        Input
        Output
    End Enum

#Region "Members"
    Private _SourceType As SourceTypes
    Public Property SourceType() As SourceTypes
        Get
            Return _SourceType
        End Get
        Set(ByVal value As SourceTypes)
            _SourceType = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _Bindables As List(Of Bindable) = New List(Of Bindable)
    Public Property Bindables() As List(Of Bindable)
        Get
            Return _Bindables
        End Get
        Set(ByVal value As List(Of Bindable))
            _Bindables = value
        End Set
    End Property

#End Region

#Region "Constructors"
    Public Sub New(sourceType As SourceTypes, name As String)
        Me.SourceType = sourceType
        Me.Name = name
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Unregister the Bindable to get disposed from GC.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub Unregister()

#End Region

End Class
