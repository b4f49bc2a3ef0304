' Types the configured Character through SendKeys whenever the trigger input exceeds 0.5, and
' saves and restores that character as the character state entry.
Imports System.Windows.Forms

Public Class KeyboardOutputNode
    Inherits Node
    Public Property Character As String

    Sub New(ByVal container As NodeContainer)
        MyBase.New(container)
        Editable = True
        Name = "Keyboard Output"
        inputFormat = NodePin.ValueType.valDouble '' Always get doubles from other nodes.
        addInput("Trigger")
        tooltip = "Generate a keyboard key press event."
    End Sub

    Public Overrides Sub process()
        Try
            ' Every process call with a trigger above 0.5 sends the key again, so an input held
            ' high repeats it. Errors from SendKeys are swallowed so they do not leave process.
            If inputs(0).getValue() > 0.5 Then
                SendKeys.Send(Character)
            End If
        Catch
        End Try
    End Sub

    Public Overrides Function getState() As System.Collections.Generic.List(Of Container.nameValuePair)
        '' Return bindable path
        Return New List(Of Container.nameValuePair) From {New nameValuePair With {.name = "character", .value = Character}}
    End Function

    Public Overrides Sub setState(state As System.Collections.Generic.List(Of Container.nameValuePair))
        MyBase.setState(state)
        For Each pair As nameValuePair In state
            If pair.name = "character" Then
                Character = pair.value
            End If
        Next
    End Sub
End Class
