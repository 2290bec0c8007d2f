Imports System.ComponentModel
Imports System.Windows.Forms

Namespace RenroNor.Registry.Dialogs
	Partial Class RegistryBrowserDialogSearchForm
		Inherits Form

#Region "members: buttons, checkbox, textbox, container..."
		Protected btnFind, btnCancel As Button
		Protected txtInput As TextBox
		Protected chkData, chkValues, chkKeys, chkCondition As CheckBox
		Private groupBox1 As GroupBox
		Private label1 As Label
		Private components As Container = Nothing
#End Region

#Region "Windows Form Designer generated code"
		''' <summary>
		''' Clean up any resources being used.
		''' </summary>
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing AndAlso Not components Is Nothing Then
				components.Dispose()
			End If
			MyBase.Dispose(disposing)
		End Sub

		Private Sub InitializeComponent()
			Me.btnFind = New System.Windows.Forms.Button
			Me.btnCancel = New System.Windows.Forms.Button
			Me.txtInput = New System.Windows.Forms.TextBox
			Me.groupBox1 = New System.Windows.Forms.GroupBox
			Me.chkData = New System.Windows.Forms.CheckBox
			Me.chkValues = New System.Windows.Forms.CheckBox
			Me.chkKeys = New System.Windows.Forms.CheckBox
			Me.chkCondition = New System.Windows.Forms.CheckBox
			Me.label1 = New System.Windows.Forms.Label
			Me.groupBox1.SuspendLayout()
			Me.SuspendLayout()
			'
			'btnFind
			'
			Me.btnFind.Enabled = False
			Me.btnFind.FlatStyle = System.Windows.Forms.FlatStyle.System
			Me.btnFind.Location = New System.Drawing.Point(312, 6)
			Me.btnFind.Name = "btnFind"
			Me.btnFind.TabIndex = 5
			Me.btnFind.Text = "&Find Next"
			AddHandler Me.btnFind.Click, AddressOf Me.OnFindItemClicked
			'
			'btnCancel
			'
			Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
			Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
			Me.btnCancel.Location = New System.Drawing.Point(312, 34)
			Me.btnCancel.Name = "btnCancel"
			Me.btnCancel.TabIndex = 6
			Me.btnCancel.Text = "&Cancel"
			AddHandler Me.btnCancel.Click, AddressOf Me.OnCancelClicked
			'
			'txtInput
			'
			Me.txtInput.Location = New System.Drawing.Point(80, 8)
			Me.txtInput.Name = "txtInput"
			Me.txtInput.Size = New System.Drawing.Size(220, 20)
			Me.txtInput.TabIndex = 0
			Me.txtInput.Text = ""
			AddHandler Me.txtInput.KeyPress, AddressOf Me.OnKeyPress
			AddHandler Me.txtInput.TextChanged, AddressOf Me.OnInputChanged
			'
			'groupBox1
			'
			Me.groupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkData, Me.chkValues, Me.chkKeys})
			Me.groupBox1.Location = New System.Drawing.Point(8, 36)
			Me.groupBox1.Name = "groupBox1"
			Me.groupBox1.Size = New System.Drawing.Size(292, 80)
			Me.groupBox1.TabIndex = 3
			Me.groupBox1.TabStop = False
			Me.groupBox1.Text = "Look at"
			'
			'chkData
			'
			Me.chkData.Checked = True
			Me.chkData.CheckState = System.Windows.Forms.CheckState.Checked
			Me.chkData.Location = New System.Drawing.Point(12, 54)
			Me.chkData.Name = "chkData"
			Me.chkData.Size = New System.Drawing.Size(272, 18)
			Me.chkData.TabIndex = 3
			Me.chkData.Text = "&Data"
			'
			'chkValues
			'
			Me.chkValues.Checked = True
			Me.chkValues.CheckState = System.Windows.Forms.CheckState.Checked
			Me.chkValues.Location = New System.Drawing.Point(12, 36)
			Me.chkValues.Name = "chkValues"
			Me.chkValues.Size = New System.Drawing.Size(272, 18)
			Me.chkValues.TabIndex = 2
			Me.chkValues.Text = "&Values"
			'
			'chkKeys
			'
			Me.chkKeys.Checked = True
			Me.chkKeys.CheckState = System.Windows.Forms.CheckState.Checked
			Me.chkKeys.Location = New System.Drawing.Point(12, 18)
			Me.chkKeys.Name = "chkKeys"
			Me.chkKeys.Size = New System.Drawing.Size(272, 18)
			Me.chkKeys.TabIndex = 1
			Me.chkKeys.Text = "&Keys"
			'
			'chkCondition
			'
			Me.chkCondition.Location = New System.Drawing.Point(8, 120)
			Me.chkCondition.Name = "chkCondition"
			Me.chkCondition.Size = New System.Drawing.Size(288, 16)
			Me.chkCondition.TabIndex = 4
			Me.chkCondition.Text = "Match &whole string only"
			'
			'label1
			'
			Me.label1.Location = New System.Drawing.Point(12, 12)
			Me.label1.Name = "label1"
			Me.label1.Size = New System.Drawing.Size(64, 16)
			Me.label1.TabIndex = 5
			Me.label1.Text = "Fi&nd what:"
			'
			'RegistryBrowserDialogSearchForm
			'
			Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
			Me.ClientSize = New System.Drawing.Size(398, 143)
			Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.label1, Me.chkCondition, Me.groupBox1, Me.txtInput, Me.btnCancel, Me.btnFind})
			Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
			Me.HelpButton = True
			Me.MaximizeBox = False
			Me.MinimizeBox = False
			Me.Name = "RegistryBrowserDialogSearchForm"
			Me.ShowInTaskbar = False
			Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
			Me.Text = "Find"
			AddHandler Me.Activated, AddressOf Me.OnActivated
			Me.groupBox1.ResumeLayout(False)
			Me.ResumeLayout(False)

		End Sub
#End Region

	End Class
End Namespace
