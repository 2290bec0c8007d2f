Imports System.ComponentModel

Namespace RenroNor.Registry.Dialogs
	<ToolboxItem(False)> _
	Public Class RegistryBrowserTreeView

		Inherits RegistryTreeView

		Public Sub New()
			MyBase.New
		End Sub

		''' <summary>
		''' Raises the BeforeExpand event.
		''' </summary>
		''' <param name="e">A TreeViewCancelEventArgs that contains the event data.</param>
		Protected Overrides Sub OnBeforeExpand(ByVal e As TreeViewCancelEventArgs)
			' The wait cursor covers only the base BeforeExpand handling and is reset to default
			' right after.
			Cursor.Current = Cursors.WaitCursor

			MyBase.OnBeforeExpand(e)

			Cursor.Current = Cursors.Default
		End Sub

	End Class
End Namespace
