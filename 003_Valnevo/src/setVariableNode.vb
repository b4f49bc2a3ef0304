''' <summary>
''' Node that writes its input's value and pin format into a named shared variable that other nodes
''' can read. The name comes from a dialog in modify or from saved state in setState; either path
''' creates the variable when it is missing and caches it in Var. The container replaces the
''' variable list through setVariables, so all variable nodes in a profile share the same entries.
''' </summary>
Public Class setVariableNode
    Inherits node

    Private varValue As Double
    Private varName As String
    ''' <summary>
    ''' This default list is used only until setVariables replaces it; a name set before then lands
    ''' in this node's own list alone.
    ''' </summary>
    Private sharedVariables As New List(Of sharedVariable)
    Private Var As sharedVariable

    Sub New()
        Me.inputFormat = nodePin.valueType.valDynamic
        Name = "Set Variable"
        addInput("Value", True)
        tooltip = "Set a the value of a variable to be used elsewhere in the node system."
    End Sub

    Public Overrides Sub process()
        ' Nothing is written until a variable name has been set.
        If Not IsNothing(Var) Then
            Var.value = inputs(0).getValue
            Var.type = inputs(0).pinFormat
        End If
    End Sub

    Public Overrides Sub modify(ByVal loc As PointF)
        If bounds.Contains(loc) Then
            Using nameDialog As New textDialog(varName, "Input Name")
            Dim D As DialogResult = nameDialog.ShowDialog()
            If D = Windows.Forms.DialogResult.OK Then
                varName = common.RemoveIllegalXMLCharacters(nameDialog.Value)
                SubTitle = varName
                ' An existing variable of the same name is reused, so two set nodes with one name
                ' write to the same entry.
                If Not variableExists(varName) Then
                    Dim sv As New sharedVariable
                    sv.name = varName
                    sharedVariables.Add(sv)
                End If
                Var = getVariable(varName)
            End If
            End Using
        End If
    End Sub

    Private Function variableExists(ByVal name As String) As Boolean
        For i = 0 To sharedVariables.Count - 1
            If sharedVariables(i).name = name Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function getVariable(ByVal name As String) As sharedVariable
        For i = 0 To sharedVariables.Count - 1
            If sharedVariables(i).name = name Then
                Return sharedVariables(i)
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Sub setState(ByVal state As List(Of container.nameValuePair))
        For Each pair In state
            If pair.name = "varName" Then
                varName = pair.value
                SubTitle = varName
                If Not variableExists(varName) Then
                    Dim sv As New sharedVariable
                    sv.name = varName
                    sharedVariables.Add(sv)
                End If
                Var = getVariable(varName)
            End If
        Next
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of container.nameValuePair)
        Dim out As New List(Of container.nameValuePair)
        Dim np As container.nameValuePair
        np.name = "varName"
        ' The name is escaped for XML before it is saved.
        np.value = System.Security.SecurityElement.Escape(Me.varName)
        out.Add(np)
        Return out
    End Function

    ''' <summary>
    ''' Stores the given list reference, so additions made here are seen by every node holding the
    ''' same list.
    ''' </summary>
    Sub setVariables(ByVal lst As List(Of sharedVariable))
        sharedVariables = lst
    End Sub

End Class
