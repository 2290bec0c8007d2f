' Partial dialog that sets up its components on construction and closes when the cancel handler
' runs.
Namespace RenroNor.Registry.Dialogs
	Partial Public Class RegistrySearchDialog

		Public Sub New()
			MyBase.New()

			InitializeComponent()
		End Sub

		Protected Sub OnCancelClicked(ByVal sender As Object, ByVal e As EventArgs)
			Me.Close()
		End Sub

	End Class
End Namespace
