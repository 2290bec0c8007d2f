' Adjusts the browser form after RegistryKeyEditor has configured it: adds a tooltip on the tree
' and hides items from the machine and hive context menus.
Imports RenroNor.Registry.Dialogs

Namespace RenroNor.Registry.Design
    Friend Class SelectionNodeEditor
        Inherits RegistryKeyEditor


#Region " Constructors "

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Methods "

        Protected Overrides Sub InitializeDialog(ByVal dialogForm As RenroNor.Registry.Dialogs.RegistryBrowserDialogForm)
            MyBase.InitializeDialog(dialogForm)

            ' display tooltip on tree
            Dim tip As System.Windows.Forms.ToolTip = New System.Windows.Forms.ToolTip
            tip.Active = True
            tip.ShowAlways = True
            tip.SetToolTip(dialogForm.registryTree, "On the right mouse click populate the tree context menu.")
            ' Nothing else holds the tooltip, so it is disposed together with the form.
            AddHandler dialogForm.Disposed, Sub() tip.Dispose()

            ' remove not relevant menuitems
            dialogForm.HideContextMenuItems(dialogForm.MachineMenu, True, New Integer() {})
            ' MachineMenu gets an empty index list; HiveMenu gets only indices 0 and 2.
            dialogForm.HideContextMenuItems(dialogForm.HiveMenu, True, New Integer() {0, 2})
        End Sub

#End Region

    End Class
End Namespace
