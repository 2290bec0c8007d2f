Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Resources
Imports RenroNor.Windows.Forms

Namespace RenroNor.Registry.Dialogs
	Partial Public Class RegistrySearchDialog
		Inherits AsyncInvokerForm

		''' <summary>
		''' Required designer variable.
		''' </summary>
		Private components As Container = Nothing

		''' <summary>
		''' Clean up any resources being used.
		''' </summary>
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing AndAlso Not components Is Nothing Then
				components.Dispose()
			End If
			MyBase.Dispose(disposing)
		End Sub

#Region "Windows Form Designer generated code"
		''' <summary>
		''' Required method for Designer support - do not modify
		''' the contents of this method with the code editor.
		''' </summary>
		Private Sub InitializeComponent()
			Dim reg As New ResourceManager(GetType(RegistrySearchDialog))
			Me.btnCancel = New System.Windows.Forms.Button
			Me.pictureBox = New System.Windows.Forms.PictureBox
			Me.lblMessage = New System.Windows.Forms.Label
			Me.SuspendLayout()
			'
			'btnCancel
			'
			Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
			Me.btnCancel.Location = New System.Drawing.Point(148, 60)
			Me.btnCancel.Name = "btnCancel"
			Me.btnCancel.TabIndex = 0
			Me.btnCancel.Text = "&Cancel"
			AddHandler Me.btnCancel.Click, AddressOf Me.OnCancelClicked
			'
			'pictureBox
			'
			Me.pictureBox.Image = CType(reg.GetObject("pictureBox.Image"), System.Drawing.Image)
			Me.pictureBox.Location = New System.Drawing.Point(16, 24)
			Me.pictureBox.Name = "pictureBox"
			Me.pictureBox.Size = New System.Drawing.Size(32, 32)
			Me.pictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
			Me.pictureBox.TabIndex = 1
			Me.pictureBox.TabStop = False
			'
			'lblMessage
			'
			Me.lblMessage.Location = New System.Drawing.Point(60, 32)
			Me.lblMessage.Name = "lblMessage"
			Me.lblMessage.Size = New System.Drawing.Size(164, 23)
			Me.lblMessage.TabIndex = 2
			Me.lblMessage.Text = "Searching the registry ..."
			'
			'RegistrySearchDialog
			'
			Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
			Me.ClientSize = New System.Drawing.Size(246, 103)
			Me.Controls.Add(Me.lblMessage)
			Me.Controls.Add(Me.pictureBox)
			Me.Controls.Add(Me.btnCancel)
			Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
			Me.MaximizeBox = False
			Me.MinimizeBox = False
			Me.Name = "RegistrySearchDialog"
			Me.ShowInTaskbar = False
			Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
			Me.Text = "Find"
			Me.ResumeLayout(False)

		End Sub
#End Region

		Protected lblMessage As Label
		Protected pictureBox As PictureBox
		Protected btnCancel As Button

	End Class
End Namespace
