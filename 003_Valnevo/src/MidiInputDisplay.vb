' Shows a running list of bindables whose values changed, newest first, and raises MidiSelected
' with the bindable the user picks.
Imports System.ComponentModel
Imports midiLib
Public Class MidiInputDisplay

    Private Sub MidiInputDisplay_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Every registered bindable is subscribed on load and unsubscribed with the same handler
        ' on dispose, so the registry's objects stop calling into this display once it is gone.
        For Each binding In BindingRegistry.bindableObjects
            AddHandler binding.BindingValueChanged, AddressOf binding_BindingValueChanged
        Next
    End Sub

    Private Sub binding_BindingValueChanged(sender As Bindable, value As BindingValue)
        ' The oldest entry at the end is dropped only when the count exceeds 100. For example, a
        ' list holding 100 grows to 101, and at 101 one entry is removed and one inserted, so the
        ' list never holds more than 101.
        If MidiInputList.Items.Count > 100 Then MidiInputList.Items.RemoveAt(MidiInputList.Items.Count - 1)
        MidiInputList.Items.Insert(0, sender)
    End Sub

    Public Event MidiSelected(sender As Object, e As Bindable)

    Private Sub MidiInputList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MidiInputList.SelectedIndexChanged
        ' A cleared selection leaves SelectedItem as Nothing, and the event is not raised for it.
        If IsNothing(MidiInputList.SelectedItem) Then
        Else
            RaiseEvent MidiSelected(Me, CType(MidiInputList.SelectedItem, Bindable))
        End If
    End Sub

    Private Sub MidiInputDisplay_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        For Each binding In BindingRegistry.bindableObjects
            RemoveHandler binding.BindingValueChanged, AddressOf binding_BindingValueChanged
        Next
    End Sub

End Class
