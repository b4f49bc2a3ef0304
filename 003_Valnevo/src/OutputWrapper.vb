''' <summary>
''' Exposes a ShowData's DMX output to scripts: the universe count and each universe's bytes, with
''' Nothing for any universe number at or past the count.
''' </summary>
Public Class OutputWrapper
    Private showManager As ShowData
    Sub New(sm As ShowData)
        showManager = sm
    End Sub

    Public Function getDMX(universe As Integer) As Byte()
        If universe < showManager.outputData.getUniverseCount Then
            Return showManager.outputData.getDMX(universe)
        Else
            Return Nothing
        End If
    End Function

    Public Function getUniverseCount() As Integer
        Return showManager.outputData.getUniverseCount
    End Function

End Class
