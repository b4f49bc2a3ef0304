' Draws one string inside its bounds with a settable font, format and color, on top of the base
' drawing. It holds no children, so its layout step does nothing.
Imports System.Drawing.Drawing2D
Public Class LabelControl
    Inherits BaseControl

    Public Property Text As String
    Public Property Font As Font = New Font("Arial", 8)
    Public Property Format As StringFormat = New StringFormat
    Public Property Color As Color = System.Drawing.Color.Black

    Public Sub New(owner As Container, path As BindingPath)
        MyBase.New(owner, path)
    End Sub

    Public Overrides Sub draw(ByVal gr As System.Drawing.Graphics)
        MyBase.draw(gr)
        ' A new brush is created for each draw from the current Color and disposed by Using.
        Using brush As New SolidBrush(Color)
            gr.DrawString(Text, Font, brush, Bounds, Format)
        End Using
    End Sub

    Public Overrides Sub ControlLayout()

    End Sub

End Class
