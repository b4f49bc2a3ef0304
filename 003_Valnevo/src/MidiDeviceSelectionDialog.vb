''' <summary>
''' Lets the user pick one registered MIDI binding device; Value holds the device name, the first
''' part of its Bindables' paths.
''' </summary>
Public Class MidiDeviceSelectionDialog
    Public Value As String

    Public Enum DevicePurpose
        Input
        Output
    End Enum

    Public Sub New(ByVal purpose As DevicePurpose)
        Me.InitializeComponent()
        Dim devices As List(Of String) = New List(Of String)
        ' Only devices opened as binding sources are listed, because only they have Bindables.
        Dim direction As String = If(purpose = DevicePurpose.Input, "Input", "Output")
        For Each bindingSource As BindingSource In BindingRegistry.bindingSources
            For Each bindable As Bindable In bindingSource.Bindables
                Dim path = bindable.BindingPath.Path
                If Not devices.Contains(path(0)) And path(1) = direction Then
                    devices.Add(path(0))
                End If
            Next
        Next

        For Each device As String In devices
            Me.cmbDevices.Items.Add(device)
        Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Value = Me.cmbDevices.SelectedItem.ToString
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' OK is enabled only while a device is selected.
    ''' </summary>
    Private Sub cmbDevices_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDevices.SelectedIndexChanged
        Me.OK_Button.Enabled = Me.cmbDevices.SelectedIndex > -1
    End Sub
End Class
