''' <summary>
''' One attribute of an effect's output for a fixture.
''' </summary>
Public Class effectAttributeData
    ''' <summary>
    ''' How Profile.setModifier joins the effect's value to the fixture's own: add sums the two,
    ''' mix keeps the higher.
    ''' </summary>
    Public Enum blendMode
        add
        mix
    End Enum

    Public type As Integer
    Public value As Integer
    ''' <summary>
    ''' Add unless set: the step engine marks only overridden values as mix, and an entry left at
    ''' 0 and add leaves the fixture's value as it is.
    ''' </summary>
    Public blendingMode As blendMode = blendMode.add
End Class
