Imports System.Windows.Forms

Namespace RenroNor.Registry.Dialogs
	''' <summary>
	''' Dialog for picking a registry key path; the chosen path is read back through ResourcePath.
	''' </summary>
	Friend Class RegistryBrowserDialogForm

		Public Sub New()
			MyBase.New()

			InitializeComponent()

		End Sub

		Protected Friend Overridable Function ShowEditorDialog(ByVal edSvc As System.Windows.Forms.Design.IWindowsFormsEditorService) As System.Windows.Forms.DialogResult

			Return edSvc.ShowDialog(Me)

		End Function

		''' <summary>
		'''     Gets or sets the resource path.
		''' </summary>
		''' <value>
		'''     The path to the resource.
		''' </value>
		Public Property ResourcePath() As String
			Get
				' A path is returned only while statusBar.Tag holds a RegistryTreeNode; any other
				' Tag gives an empty string.
				If TypeOf Me.statusBar.Tag Is RegistryTreeNode Then
					Dim node As RegistryTreeNode = DirectCast(statusBar.Tag, RegistryTreeNode)

					Return RegistryPathBuilder.CreatePath(node.BaseKey, node.SubKeyPath)
				End If

				Return String.Empty
			End Get
			Set(ByVal value As String)
				' After Tag is cleared the getter returns an empty string; the assigned text only
				' appears in the first status panel.
				Me.statusBar.Tag = Nothing
				Me.statusBar.Panels(0).Text = value
			End Set
		End Property

		Public Property Description() As String
			Get
				Return labelDescription.Text
			End Get
			Set(ByVal value As String)
				labelDescription.Text = value
			End Set
		End Property

		Public ReadOnly Property HiveMenu() As ContextMenu
			Get
				Return MyBase.hiveMenu
			End Get
		End Property

		Public ReadOnly Property MachineMenu() As ContextMenu
			Get
				Return MyBase.machineMenu
			End Get
		End Property

		''' <summary>
		''' Items whose index is not in excludeIndexes get Visible = Not invisible, and listed items
		''' keep their state. A Nothing menu changes nothing.
		''' </summary>
		Public Sub HideContextMenuItems(ByVal menu As ContextMenu, ByVal invisible As Boolean, ByVal excludeIndexes() As Integer)
			Dim i As Integer
			Dim idx As Integer

			i = 0
			While menu IsNot Nothing AndAlso i < menu.MenuItems.Count
				' Note: Array.BinarySearch() needs a sorted index array!
				idx = Array.BinarySearch(excludeIndexes, i)
				' BinarySearch returns a negative number when the index is not listed.
				If idx < 0 Then menu.MenuItems(i).Visible = Not invisible
				i += 1
			End While

		End Sub

	End Class
End Namespace
