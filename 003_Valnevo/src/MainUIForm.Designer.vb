<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainUIForm
    Inherits System.Windows.Forms.Form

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
        Me.outputTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MainMenu = New System.Windows.Forms.MenuStrip()
        Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewShowMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenProjectMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveProjectAsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BundleShowMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenBundleMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportCuelistMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportPDFMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.UndoMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RedoMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UndoListMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.BindingsMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewBindingMapMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddonsMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.AudioPlayerMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MobileControlMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RegisterMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MainMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'outputTimer
        '
        Me.outputTimer.Interval = 33
        '
        'MainMenu
        '
        Me.MainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu, Me.EditMenu, Me.SettingsMenu, Me.BindingsMenu, Me.AddonsMenu, Me.ToolsMenu})
        Me.MainMenu.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu.Name = "MainMenu"
        Me.MainMenu.Size = New System.Drawing.Size(1280, 24)
        Me.MainMenu.TabIndex = 0
        '
        'FileMenu
        '
        Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewShowMenuItem, Me.OpenProjectMenuItem, Me.SaveProjectAsMenuItem, Me.BundleShowMenuItem, Me.OpenBundleMenuItem, Me.ExportCuelistMenuItem, Me.ExportPDFMenuItem})
        Me.FileMenu.Name = "FileMenu"
        Me.FileMenu.Text = "&File"
        '
        'NewShowMenuItem
        '
        Me.NewShowMenuItem.Name = "NewShowMenuItem"
        Me.NewShowMenuItem.Text = "&New Show"
        '
        'OpenProjectMenuItem
        '
        Me.OpenProjectMenuItem.Name = "OpenProjectMenuItem"
        Me.OpenProjectMenuItem.Text = "&Open Project..."
        '
        'SaveProjectAsMenuItem
        '
        Me.SaveProjectAsMenuItem.Name = "SaveProjectAsMenuItem"
        Me.SaveProjectAsMenuItem.Text = "Save Project &As..."
        '
        'BundleShowMenuItem
        '
        Me.BundleShowMenuItem.Name = "BundleShowMenuItem"
        Me.BundleShowMenuItem.Text = "&Bundle Show..."
        '
        'OpenBundleMenuItem
        '
        Me.OpenBundleMenuItem.Name = "OpenBundleMenuItem"
        Me.OpenBundleMenuItem.Text = "Open B&undle..."
        '
        'ExportCuelistMenuItem
        '
        Me.ExportCuelistMenuItem.Name = "ExportCuelistMenuItem"
        Me.ExportCuelistMenuItem.Text = "Export &Cuelist..."
        '
        'ExportPDFMenuItem
        '
        Me.ExportPDFMenuItem.Name = "ExportPDFMenuItem"
        Me.ExportPDFMenuItem.Text = "Export Channel List to &PDF..."
        '
        'EditMenu
        '
        Me.EditMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UndoMenuItem, Me.RedoMenuItem, Me.UndoListMenuItem})
        Me.EditMenu.Name = "EditMenu"
        Me.EditMenu.Text = "&Edit"
        '
        'UndoMenuItem
        '
        Me.UndoMenuItem.Name = "UndoMenuItem"
        Me.UndoMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.UndoMenuItem.Text = "&Undo"
        '
        'RedoMenuItem
        '
        Me.RedoMenuItem.Name = "RedoMenuItem"
        Me.RedoMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y), System.Windows.Forms.Keys)
        Me.RedoMenuItem.Text = "&Redo"
        '
        'UndoListMenuItem
        '
        Me.UndoListMenuItem.Name = "UndoListMenuItem"
        Me.UndoListMenuItem.Text = "Undo &List"
        '
        'SettingsMenu
        '
        Me.SettingsMenu.Name = "SettingsMenu"
        Me.SettingsMenu.Text = "&Settings..."
        '
        'BindingsMenu
        '
        Me.BindingsMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewBindingMapMenuItem})
        Me.BindingsMenu.Name = "BindingsMenu"
        Me.BindingsMenu.Text = "&Binding Maps"
        '
        'NewBindingMapMenuItem
        '
        Me.NewBindingMapMenuItem.Name = "NewBindingMapMenuItem"
        Me.NewBindingMapMenuItem.Text = "&New Binding Map..."
        '
        'AddonsMenu
        '
        Me.AddonsMenu.Name = "AddonsMenu"
        Me.AddonsMenu.Text = "&Addons"
        '
        'ToolsMenu
        '
        Me.ToolsMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AudioPlayerMenuItem, Me.MobileControlMenuItem, Me.RegisterMenuItem})
        Me.ToolsMenu.Name = "ToolsMenu"
        Me.ToolsMenu.Text = "&Tools"
        '
        'AudioPlayerMenuItem
        '
        Me.AudioPlayerMenuItem.Name = "AudioPlayerMenuItem"
        Me.AudioPlayerMenuItem.Text = "&Audio Player"
        '
        'MobileControlMenuItem
        '
        Me.MobileControlMenuItem.Name = "MobileControlMenuItem"
        Me.MobileControlMenuItem.Text = "&Mobile Control"
        '
        'RegisterMenuItem
        '
        Me.RegisterMenuItem.Name = "RegisterMenuItem"
        Me.RegisterMenuItem.Text = "&Register..."
        '
        'MainUIForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(1280, 800)
        Me.Controls.Add(Me.MainMenu)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MainMenu
        Me.Name = "MainUIForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Text = "Valnevo"
        Me.MainMenu.ResumeLayout(False)
        Me.MainMenu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents outputTimer As System.Windows.Forms.Timer
    Friend WithEvents MainMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents FileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewShowMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenProjectMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveProjectAsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BundleShowMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenBundleMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportCuelistMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportPDFMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RedoMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoListMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingsMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BindingsMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewBindingMapMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddonsMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AudioPlayerMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MobileControlMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RegisterMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
