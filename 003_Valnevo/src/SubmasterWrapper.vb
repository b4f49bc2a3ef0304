''' <summary>
''' Lets scripts set, hold and release submasters by index on ShowData, ignoring any index at or
''' past the submaster count. Holding makes each group the submaster touches track submasters.
''' Releasing clears those groups' overrides, recalculates overrides across groups, then raises
''' timeChanged through the scripting API at the current time.
''' </summary>
Public Class SubmasterWrapper
    Dim showManager As ShowData

    Public Sub New(ByVal sm As ShowData)
        Me.showManager = sm
    End Sub

    Public Sub setSubmaster(ByVal index As Integer, ByVal value As Double)
        If index < showManager.getSubmasterCount Then
            showManager.getSubmaster(index).setPercentage(value)
        End If
    End Sub

    Public Sub holdSubmaster(ByVal index As Integer)
        If index < showManager.getSubmasterCount Then
            Dim groupVals = showManager.getSubmaster(index).getGroupValues()
            For Each p In groupVals
                p.Group.trackSubmasters()
            Next
        End If
    End Sub

    Public Sub releaseSubmaster(ByVal index As Integer)
        If index < showManager.getSubmasterCount Then
            Dim groupVals = showManager.getSubmaster(index).getGroupValues()
            For Each p In groupVals
                p.Group.clearOverrides(True)
            Next
            showManager.groups.RecalculateOverrides()
            showManager.api.setTime(TimeHandler.time)
        End If
    End Sub
End Class
