' Grid stores cells as rows of columns: a placed group sits in the top-left cell of its area, and
' nullContainer placeholders fill the rest. Any cell that is not Nothing counts as occupied for
' placement and resize checks. EffectNodeContainer builds a node graph with one input and one
' output node. It runs the graph under a lock, processing the input node first, and re-links its
' named nodes when they are loaded.
Imports Valnevo.nodeFramework

''' <summary>
''' Empty marker type that fills the non-anchor cells of a placed group so those cells read as
''' occupied.
''' </summary>
Public Class nullContainer

End Class

Public Class Grid

    Private colSize, rowSize As Integer
    ''' <summary>
    ''' Jagged array indexed fields(row)(col), so every access puts the row first.
    ''' </summary>
    Private fields()() As Object


    Public ReadOnly Property Columns As Integer
        Get
            Return colSize
        End Get
    End Property

    Public ReadOnly Property Rows As Integer
        Get
            Return rowSize
        End Get
    End Property

    Public Sub New(ByVal col As Integer, ByVal row As Integer)

        setSize(col, row)

    End Sub

    Public Sub setSize(ByVal c As Integer, ByVal r As Integer)

        colSize = c
        rowSize = r
        ' ReDim Preserve keeps existing cells when resizing; rows added here start as Nothing and
        ' get their column arrays in the loop below.
        ReDim Preserve fields(r - 1)
        For v As Integer = 0 To fields.Count - 1
            ReDim Preserve fields(v)(c - 1)
        Next

    End Sub

    Public Function getField(ByVal col As Integer, ByVal row As Integer) As Object

        Return fields(row)(col)

    End Function

    Public Sub setField(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal group As groupContainer)

        ' An area that would run past the right or bottom edge is ignored without any signal, so
        ' callers should check isRegionAvailable first.
        If x + width > colSize Or y + height > rowSize Then Return

        For tx As Integer = x To x + width - 1
            For ty As Integer = y To y + height - 1

                fields(ty)(tx) = New nullContainer

            Next
        Next

        ' The anchor cell is overwritten last, so the group replaces the placeholder written there
        ' by the loop.
        fields(y)(x) = group

    End Sub

    Public Sub clearRegion(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)

        For tx As Integer = x To x + width - 1
            For ty As Integer = y To y + height - 1

                ' Only the upper bounds are checked, so the parts of the area inside the grid are
                ' still cleared.
                If tx < Columns And ty < Rows Then
                    fields(ty)(tx) = Nothing
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Scans row by row and takes the first empty cell whose whole area is free. For example, in a
    ''' 3x2 grid with only (0,0) taken, a 2x1 request lands at (1,0). Returns (-1,-1) when nothing
    ''' fits.
    ''' </summary>
    Public Function setFirstAvailableField(ByVal group As groupContainer, width As Integer, height As Integer) As Point

        For ty As Integer = 0 To Rows - 1
            For tx As Integer = 0 To Columns - 1
                If fields(ty)(tx) Is Nothing Then
                    If isRegionAvailable(tx, ty, width, height) Then

                        setField(tx, ty, width, height, group)
                        Return New Point(tx, ty)

                    End If
                End If
            Next
        Next

        Return New Point(-1, -1)

    End Function

    ''' <summary>
    ''' Succeeds only if every cell that would be cut off, in rows from rowCount on and columns from
    ''' colCount on, is empty. A size equal to or larger than the current one always passes.
    ''' </summary>
    Public Function canResize(ByVal colCount As Integer, ByVal rowCount As Integer) As Boolean

        For ty As Integer = rowCount To Rows - 1
            For tx As Integer = 0 To Columns - 1
                If Not IsNothing(fields(ty)(tx)) Then Return False
            Next
        Next

        For ty As Integer = 0 To Rows - 1
            For tx As Integer = colCount To Columns - 1
                If Not IsNothing(fields(ty)(tx)) Then Return False
            Next
        Next

        Return True

    End Function

    Public Function isRegionAvailable(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As Boolean

        ' The column count is read from row 0, so this assumes the grid has at least one row.
        If x + width > fields(0).Count Then Return False
        If y + height > fields.Count Then Return False
        If x < 0 Or y < 0 Then Return False

        For tx As Integer = x To x + width - 1
            For ty As Integer = y To y + height - 1

                If Not IsNothing(fields(ty)(tx)) Then Return False

            Next
        Next

        Return True

    End Function

End Class

Public Class EffectNodeContainer
    Inherits NodeContainer

    Public outputNode As EffectOutputNode
    Public settingsNode As EffectSettingsNode
    Public effectInputNode As EffectInputNode

    Private showManager As ShowData

    Public Sub New(ByVal sm As ShowData)

        showManager = sm

        ' The input and output nodes start 150 units left and right of their default location,
        ' with the debugger attached to each.
        Nodes.Add(New EffectInputNode(Me))
        Nodes(Nodes.Count - 1).attachDebugger(DebugEngine)
        effectInputNode = Nodes(Nodes.Count - 1)
        effectInputNode.location.X -= 150

        Nodes.Add(New EffectOutputNode(Me))
        Nodes(Nodes.Count - 1).attachDebugger(DebugEngine)
        outputNode = Nodes(Nodes.Count - 1)
        outputNode.location.X += 150

    End Sub

    Protected Overrides Sub PostLoadNodes()
        getValues()
    End Sub

    Public Overrides Sub Execute()

        SyncLock syncObject

            DebugEngine.Reset()

            ' The input node runs before any other node, then every other source node runs in list
            ' order.
            effectInputNode.process()

            For v As Integer = 0 To Nodes.Count - 1
                If Nodes(v) IsNot effectInputNode Then
                    If Nodes(v).isSource Then
                        Nodes(v).process()
                    End If
                End If
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' The input node keeps its state; every other node is reset.
    ''' </summary>
    Public Sub reset()

        SyncLock syncObject

            For v As Integer = 0 To Nodes.Count - 1
                If Nodes(v) IsNot effectInputNode Then
                    Nodes(v).reset()
                End If
            Next

        End SyncLock

    End Sub

    Public Function getValues() As EffectOutputNode.NodeValueOutput()

        Return outputNode.getValues()

    End Function

    ''' <summary>
    ''' Matches loaded nodes by name to the fields above and gives audio input nodes the show's
    ''' audio input.
    ''' </summary>
    Protected Overrides Sub LoadNodeHandler(nodeName As String, nodeObject As Node)
        Select Case nodeName

            Case "Effect Output"

                outputNode = nodeObject

            Case "Effect Settings"

                settingsNode = nodeObject

            Case "Effect Input"

                effectInputNode = nodeObject

            Case "Audio Input"

                CType(nodeObject, AudioInputNode).AudioIn = showManager.AudioIn

        End Select
    End Sub

End Class
