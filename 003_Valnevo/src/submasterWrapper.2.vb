''' <summary>
''' Lets scripts drive submasters by index in the shared show data: set a percentage, make the
''' groups a submaster feeds track it, or release them by clearing their overrides.
''' </summary>
Public Class submasterWrapper
    Private showManager As showData

    Sub New(ByVal sm As showData)
        showManager = sm
    End Sub

    Public Sub setSubmaster(ByVal index As Integer, ByVal value As Double)
        ' An index at or past the submaster count is ignored silently.
        If index < showManager.getSubmasterCount() Then
            showManager.getSubmaster(index).setPercentage(value)
        End If
    End Sub

    Public Sub holdSubmaster(ByVal index As Integer)
        If index < showManager.getSubmasterCount() Then
            Dim groupValues As List(Of groupValuePair) = showManager.getSubmaster(index).getGroupValues()
            For Each g In groupValues
                g.Group.trackSubmasters()
            Next
        End If
    End Sub

    Public Sub releaseSubmaster(ByVal index As Integer)
        If index < showManager.getSubmasterCount() Then
            Dim groupValues As List(Of groupValuePair) = showManager.getSubmaster(index).getGroupValues()
            For Each g In groupValues
                g.Group.clearOverrides(True)
            Next
            ' After clearing, overrides are recalculated from the root group, then the current
            ' time is re-applied so outputs refresh.
            showManager.groups.RecalculateOverrides()

            'Update everything
            showManager.api.setTime(timeHandler.time)
        End If
    End Sub
End Class
