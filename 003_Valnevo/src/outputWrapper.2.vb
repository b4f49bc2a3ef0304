''' <summary>
''' Reads output through the shared show data: the universe count, and one universe's DMX bytes, or
''' Nothing when the index reaches that count.
''' </summary>
Public Class outputWrapper
    Private showManager As showData

    Sub New(ByVal sm As showData)
        showManager = sm
    End Sub

    Public Function getDMX(ByVal universe As Integer) As Byte()
        If universe < showManager.outputData.getUniverseCount Then
            Return showManager.outputData.getDMX(universe)
        Else
            Return Nothing
        End If
    End Function

    Public Function getUniverseCount() As Integer
        Return showManager.outputData.getUniverseCount()
    End Function
End Class
