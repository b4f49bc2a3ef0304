<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MidiInputDisplay
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MidiInputList = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'MidiInputList
        '
        Me.MidiInputList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MidiInputList.FormattingEnabled = True
        Me.MidiInputList.Location = New System.Drawing.Point(0, 0)
        Me.MidiInputList.Name = "MidiInputList"
        Me.MidiInputList.Size = New System.Drawing.Size(314, 149)
        Me.MidiInputList.TabIndex = 0
        '
        'MidiInputDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.MidiInputList)
        Me.Name = "MidiInputDisplay"
        Me.Size = New System.Drawing.Size(314, 149)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MidiInputList As System.Windows.Forms.ListBox

End Class
