Namespace RenroNor.Registry.Dialogs
Partial Class RegistryDialogBase
    Inherits System.Windows.Forms.Form

    Protected menuExtension As RenroNor.Windows.Forms.MenuExtension
    Protected hiveMenu As System.Windows.Forms.ContextMenu
    Protected machineMenu As System.Windows.Forms.ContextMenu
    Protected machineMenu_Collapse As System.Windows.Forms.MenuItem
    Protected hiveMenu_Expand As System.Windows.Forms.MenuItem
    Protected machineMenu_Export As System.Windows.Forms.MenuItem
    Protected machineMenu_Disconnect As System.Windows.Forms.MenuItem
    Protected hiveMenu_NewKey As System.Windows.Forms.MenuItem
    Protected hiveMenu_Find As System.Windows.Forms.MenuItem
    Protected hiveMenu_Delete As System.Windows.Forms.MenuItem
    Protected hiveMenu_Rename As System.Windows.Forms.MenuItem
    Protected hiveMenu_Export As System.Windows.Forms.MenuItem
    Protected hiveMenu_Permissions As System.Windows.Forms.MenuItem
    Protected hiveMenu_CopyKeyName As System.Windows.Forms.MenuItem
    Protected Friend btnOkey As System.Windows.Forms.Button
    Protected Friend btnCancel As System.Windows.Forms.Button
    Protected Friend statusBar As System.Windows.Forms.StatusBar
    Protected Friend dockingPanel As System.Windows.Forms.Panel
    Protected Friend registryTree As RegistryBrowserTreeView
    Friend registrySearcher As RegistrySearcher
    Private menuItem46 As System.Windows.Forms.MenuItem
    Private menuItem50 As System.Windows.Forms.MenuItem
    Private menuItem54 As System.Windows.Forms.MenuItem
    Private menuItem56 As System.Windows.Forms.MenuItem
    Private menuItem58 As System.Windows.Forms.MenuItem
    Private statusBarPanel1 As System.Windows.Forms.StatusBarPanel
    Private saveFileDialog1 As System.Windows.Forms.SaveFileDialog

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing AndAlso (Not components Is Nothing) Then
            components.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.dockingPanel = New System.Windows.Forms.Panel()
        Me.registryTree = New RegistryBrowserTreeView()
        Me.hiveMenu = New System.Windows.Forms.ContextMenu()
        Me.hiveMenu_Expand = New System.Windows.Forms.MenuItem()
        Me.hiveMenu_NewKey = New System.Windows.Forms.MenuItem()
        Me.hiveMenu_Find = New System.Windows.Forms.MenuItem()
        Me.menuItem46 = New System.Windows.Forms.MenuItem()
        Me.hiveMenu_Delete = New System.Windows.Forms.MenuItem()
        Me.hiveMenu_Rename = New System.Windows.Forms.MenuItem()
        Me.menuItem50 = New System.Windows.Forms.MenuItem()
        Me.hiveMenu_Export = New System.Windows.Forms.MenuItem()
        Me.hiveMenu_Permissions = New System.Windows.Forms.MenuItem()
        Me.menuItem54 = New System.Windows.Forms.MenuItem()
        Me.hiveMenu_CopyKeyName = New System.Windows.Forms.MenuItem()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOkey = New System.Windows.Forms.Button()
        Me.machineMenu = New System.Windows.Forms.ContextMenu()
        Me.machineMenu_Collapse = New System.Windows.Forms.MenuItem()
        Me.menuItem56 = New System.Windows.Forms.MenuItem()
        Me.machineMenu_Export = New System.Windows.Forms.MenuItem()
        Me.menuItem58 = New System.Windows.Forms.MenuItem()
        Me.machineMenu_Disconnect = New System.Windows.Forms.MenuItem()
        Me.statusBar = New System.Windows.Forms.StatusBar()
        Me.statusBarPanel1 = New System.Windows.Forms.StatusBarPanel()
        Me.saveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.menuExtension = New RenroNor.Windows.Forms.MenuExtension(Me.components)
        Me.registrySearcher = New RegistrySearcher()
        Me.dockingPanel.SuspendLayout()
        CType(Me.statusBarPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.registrySearcher, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dockingPanel
        '
        Me.dockingPanel.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.dockingPanel.Controls.Add(Me.registryTree)
        Me.dockingPanel.DockPadding.All = 10
        Me.dockingPanel.Location = New System.Drawing.Point(0, 0)
        Me.dockingPanel.Name = "dockingPanel"
        Me.dockingPanel.Size = New System.Drawing.Size(320, 264)
        Me.dockingPanel.TabIndex = 0
        '
        'registryTree
        '
        Me.registryTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.registryTree.Location = New System.Drawing.Point(10, 10)
        Me.registryTree.Name = "registryTree"
        Me.registryTree.Size = New System.Drawing.Size(300, 244)
        Me.registryTree.TabIndex = 0
        AddHandler Me.registryTree.MouseDown, New System.Windows.Forms.MouseEventHandler(AddressOf Me.registryTree_MouseDown)
        AddHandler Me.registryTree.Click, New System.EventHandler(AddressOf Me.registryTree_Click)
        AddHandler Me.registryTree.MouseUp, New System.Windows.Forms.MouseEventHandler(AddressOf Me.registryTree_MouseUp)
        AddHandler Me.registryTree.AfterSelect, New System.Windows.Forms.TreeViewEventHandler(AddressOf Me.registryTree_AfterSelect)
        AddHandler Me.registryTree.AfterLabelEdit, New System.Windows.Forms.NodeLabelEditEventHandler(AddressOf Me.registryTree_AfterLabelEdit)
        '
        'hiveMenu
        '
        Me.hiveMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.hiveMenu_Expand, Me.hiveMenu_NewKey, Me.hiveMenu_Find, Me.menuItem46, Me.hiveMenu_Delete, Me.hiveMenu_Rename, Me.menuItem50, Me.hiveMenu_Export, Me.hiveMenu_Permissions, Me.menuItem54, Me.hiveMenu_CopyKeyName})
        '
        'hiveMenu_Expand
        '
        Me.menuExtension.SetCaptions(Me.hiveMenu_Expand, New String(-1) {})
        Me.hiveMenu_Expand.Index = 0
        Me.hiveMenu_Expand.Text = "Expand"
        AddHandler Me.hiveMenu_Expand.Click, New System.EventHandler(AddressOf Me.hiveMenu_Expand_Click)
        '
        'hiveMenu_NewKey
        '
        Me.menuExtension.SetCaptions(Me.hiveMenu_NewKey, New String(-1) {})
        Me.hiveMenu_NewKey.Index = 1
        Me.hiveMenu_NewKey.Text = "&New Key"
        AddHandler Me.hiveMenu_NewKey.Click, New System.EventHandler(AddressOf Me.hiveMenu_NewKey_Click)
        '
        'hiveMenu_Find
        '
        Me.menuExtension.SetCaptions(Me.hiveMenu_Find, New String(-1) {})
        Me.hiveMenu_Find.Index = 2
        Me.hiveMenu_Find.Text = "&Find..."
        AddHandler Me.hiveMenu_Find.Click, New System.EventHandler(AddressOf Me.OnFindItemClicked)
        '
        'menuItem46
        '
        Me.menuExtension.SetCaptions(Me.menuItem46, New String(-1) {})
        Me.menuItem46.Index = 3
        Me.menuItem46.Text = "-"
        '
        'hiveMenu_Delete
        '
        Me.menuExtension.SetCaptions(Me.hiveMenu_Delete, New String(-1) {})
        Me.hiveMenu_Delete.Enabled = False
        Me.hiveMenu_Delete.Index = 4
        Me.hiveMenu_Delete.Text = "&Delete"
        AddHandler Me.hiveMenu_Delete.Click, New System.EventHandler(AddressOf Me.hiveMenu_Delete_Click)
        '
        'hiveMenu_Rename
        '
        Me.menuExtension.SetCaptions(Me.hiveMenu_Rename, New String(-1) {})
        Me.hiveMenu_Rename.Enabled = False
        Me.hiveMenu_Rename.Index = 5
        Me.hiveMenu_Rename.Text = "&Rename"
        AddHandler Me.hiveMenu_Rename.Click, New System.EventHandler(AddressOf Me.hiveMenu_Rename_Click)
        '
        'menuItem50
        '
        Me.menuExtension.SetCaptions(Me.menuItem50, New String(-1) {})
        Me.menuItem50.Index = 6
        Me.menuItem50.Text = "-"
        '
        'hiveMenu_Export
        '
        Me.menuExtension.SetCaptions(Me.hiveMenu_Export, New String(-1) {})
        Me.hiveMenu_Export.Index = 7
        Me.hiveMenu_Export.Text = "&Export"
        AddHandler Me.hiveMenu_Export.Click, New System.EventHandler(AddressOf Me.hiveMenu_Export_Click)
        '
        'hiveMenu_Permissions
        '
        Me.menuExtension.SetCaptions(Me.hiveMenu_Permissions, New String(-1) {})
        Me.hiveMenu_Permissions.Enabled = False
        Me.hiveMenu_Permissions.Index = 8
        Me.hiveMenu_Permissions.Text = "&Permissions..."
        '
        'menuItem54
        '
        Me.menuExtension.SetCaptions(Me.menuItem54, New String(-1) {})
        Me.menuItem54.Index = 9
        Me.menuItem54.Text = "-"
        '
        'hiveMenu_CopyKeyName
        '
        Me.menuExtension.SetCaptions(Me.hiveMenu_CopyKeyName, New String(-1) {})
        Me.hiveMenu_CopyKeyName.Index = 10
        Me.hiveMenu_CopyKeyName.Text = "&Copy Key Name"
        AddHandler Me.hiveMenu_CopyKeyName.Click, New System.EventHandler(AddressOf Me.hiveMenu_CopyKeyName_Click)
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(224, 272)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "&Cancel"
        AddHandler Me.btnCancel.Click, New System.EventHandler(AddressOf Me.btnCancel_Click)
        '
        'btnOkey
        '
        Me.btnOkey.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnOkey.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOkey.Location = New System.Drawing.Point(136, 272)
        Me.btnOkey.Name = "btnOkey"
        Me.btnOkey.TabIndex = 2
        Me.btnOkey.Text = "&OK"
        AddHandler Me.btnOkey.Click, New System.EventHandler(AddressOf Me.btnOkey_Click)
        '
        'machineMenu
        '
        Me.machineMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.machineMenu_Collapse, Me.menuItem56, Me.machineMenu_Export, Me.menuItem58, Me.machineMenu_Disconnect})
        '
        'machineMenu_Collapse
        '
        Me.menuExtension.SetCaptions(Me.machineMenu_Collapse, New String() {"Collapse", "Expand"})
        Me.machineMenu_Collapse.Index = 0
        Me.machineMenu_Collapse.Text = "Collapse"
        AddHandler Me.machineMenu_Collapse.Click, New System.EventHandler(AddressOf Me.machineMenu_Collapse_Click)
        '
        'menuItem56
        '
        Me.menuExtension.SetCaptions(Me.menuItem56, New String(-1) {})
        Me.menuItem56.Index = 1
        Me.menuItem56.Text = "-"
        '
        'machineMenu_Export
        '
        Me.menuExtension.SetCaptions(Me.machineMenu_Export, New String(-1) {})
        Me.machineMenu_Export.Index = 2
        Me.machineMenu_Export.Text = "&Export"
        '
        'menuItem58
        '
        Me.menuExtension.SetCaptions(Me.menuItem58, New String(-1) {})
        Me.menuItem58.Index = 3
        Me.menuItem58.Text = "-"
        '
        'machineMenu_Disconnect
        '
        Me.menuExtension.SetCaptions(Me.machineMenu_Disconnect, New String(-1) {})
        Me.machineMenu_Disconnect.Enabled = False
        Me.machineMenu_Disconnect.Index = 4
        Me.machineMenu_Disconnect.Text = "&Disconnect"
        AddHandler Me.machineMenu_Disconnect.Click, New System.EventHandler(AddressOf Me.machineMenu_Disconnect_Click)
        '
        'statusBar
        '
        Me.statusBar.Location = New System.Drawing.Point(0, 303)
        Me.statusBar.Name = "statusBar"
        Me.statusBar.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.statusBarPanel1})
        Me.statusBar.ShowPanels = True
        Me.statusBar.Size = New System.Drawing.Size(320, 18)
        Me.statusBar.TabIndex = 4
        '
        'statusBarPanel1
        '
        Me.statusBarPanel1.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.statusBarPanel1.Width = 304
        '
        'saveFileDialog1
        '
        Me.saveFileDialog1.DefaultExt = "reg"
        Me.saveFileDialog1.Filter = "Registration Files (*.reg)|*.reg|All Files (*.*)|*.*"
        Me.saveFileDialog1.FilterIndex = 2
        Me.saveFileDialog1.RestoreDirectory = True
        Me.saveFileDialog1.ShowHelp = True
        '
        'menuExtension
        '
        Me.menuExtension.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World)
        '
        'registrySearcher
        '
        Me.registrySearcher.MultipleSearch = True
        Me.registrySearcher.StartupNode = RenroNor.Registry.Design.SelectionNode.Empty
        Me.registrySearcher.SynchronizingObject = Me
        AddHandler Me.registrySearcher.Completed, New System.EventHandler(AddressOf Me.OnRegistrySearcherCompleted)
        AddHandler Me.registrySearcher.Matched, New RegistryMatchEventHandler(AddressOf Me.OnRegistrySearcherMatched)
        '
        'RegistryDialogBase
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(320, 321)
        Me.Controls.Add(Me.statusBar)
        Me.Controls.Add(Me.dockingPanel)
        Me.Controls.Add(Me.btnOkey)
        Me.Controls.Add(Me.btnCancel)
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RegistryDialogBase"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.dockingPanel.ResumeLayout(False)
        CType(Me.statusBarPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.registrySearcher, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
