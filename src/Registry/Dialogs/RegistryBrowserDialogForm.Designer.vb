Imports System.ComponentModel
Imports System.Windows.Forms

Namespace RenroNor.Registry.Dialogs
	Partial Class RegistryBrowserDialogForm
		Inherits RegistryDialogBase

		Private components As Container = Nothing

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing AndAlso Not components Is Nothing Then
				components.Dispose()
			End If
			MyBase.Dispose(disposing)
		End Sub

#Region " Windows Form Designer generated code "

		Private Sub InitializeComponent()
            Me.headPanel = New System.Windows.Forms.Panel
            Me.labelDescription = New System.Windows.Forms.Label
            Me.dockingPanel.SuspendLayout()
            Me.headPanel.SuspendLayout()
            Me.SuspendLayout()
            '
            'menuExtension
            '
            Me.menuExtension.SetCaptions(Me.hiveMenu_Expand, New String() {"Expand", "Collapse"})
            '
            'btnOkey
            '
            Me.btnOkey.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.btnOkey.Location = New System.Drawing.Point(136, 278)
            Me.btnOkey.Name = "btnOkey"
            '
            'btnCancel
            '
            Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.btnCancel.Location = New System.Drawing.Point(224, 278)
            Me.btnCancel.Name = "btnCancel"
            '
            'statusBar
            '
            Me.statusBar.Location = New System.Drawing.Point(0, 309)
            Me.statusBar.Name = "statusBar"
            '
            'dockingPanel
            '
            Me.dockingPanel.DockPadding.Bottom = 10
            Me.dockingPanel.DockPadding.Left = 10
            Me.dockingPanel.DockPadding.Right = 10
            Me.dockingPanel.DockPadding.Top = 10
            Me.dockingPanel.Location = New System.Drawing.Point(0, 48)
            Me.dockingPanel.Name = "dockingPanel"
            Me.dockingPanel.Size = New System.Drawing.Size(320, 230)
            '
            'registryTree
            '
            Me.registryTree.Name = "registryTree"
            Me.registryTree.Size = New System.Drawing.Size(300, 210)
            '
            'headPanel
            '
            Me.headPanel.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right)
            Me.headPanel.Controls.Add(Me.labelDescription)
            Me.headPanel.DockPadding.All = 10
            Me.headPanel.Location = New System.Drawing.Point(0, 0)
            Me.headPanel.Name = "headPanel"
            Me.headPanel.Size = New System.Drawing.Size(320, 44)
            Me.headPanel.TabIndex = 5
            '
            'labelDescription
            '
            Me.labelDescription.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right)
            Me.labelDescription.Location = New System.Drawing.Point(10, 10)
            Me.labelDescription.Name = "labelDescription"
            Me.labelDescription.Size = New System.Drawing.Size(300, 24)
            Me.labelDescription.TabIndex = 0
            '
            'RegistryBrowserDialogForm
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.ClientSize = New System.Drawing.Size(320, 327)
            Me.Controls.Add(Me.headPanel)
            Me.MinimumSize = New System.Drawing.Size(260, 300)
            Me.Name = "RegistryBrowserDialogForm"
            Me.Text = "Registry Browser"
            Me.Controls.SetChildIndex(Me.statusBar, 0)
            Me.Controls.SetChildIndex(Me.headPanel, 0)
            Me.Controls.SetChildIndex(Me.btnCancel, 0)
            Me.Controls.SetChildIndex(Me.btnOkey, 0)
            Me.Controls.SetChildIndex(Me.dockingPanel, 0)
            Me.dockingPanel.ResumeLayout(False)
            Me.headPanel.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

#End Region

		Private headPanel As Panel
		Private labelDescription As Label

	End Class
End Namespace
