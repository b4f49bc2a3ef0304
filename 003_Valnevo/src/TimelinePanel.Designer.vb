<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TimelinePanel
    Inherits Container

    'Form overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.TimelineContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AddEffectsTrackToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TimelineContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenu
        '
        Me.TimelineContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddEffectsTrackToolStripMenuItem})
        Me.TimelineContextMenu.Name = "ContextMenu"
        Me.TimelineContextMenu.Size = New System.Drawing.Size(167, 26)
        '
        'AddEffectsTrackToolStripMenuItem
        '
        Me.AddEffectsTrackToolStripMenuItem.Name = "AddEffectsTrackToolStripMenuItem"
        Me.AddEffectsTrackToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.AddEffectsTrackToolStripMenuItem.Text = "Add Effects Track"
        '
        'TimelinePanel
        '
        Me.ContextMenuStrip = Me.TimelineContextMenu
        Me.Size = New System.Drawing.Size(693, 419)
        Me.TimelineContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.DoubleBuffered = True

    End Sub
    Friend WithEvents TimelineContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents AddEffectsTrackToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
