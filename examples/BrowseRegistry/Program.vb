Imports System.Windows.Forms
Imports RenroNor.Registry.Dialogs

' Shows the registry browser dialog and prints the key that was chosen.
Module Program

    <STAThread()>
    Sub Main()
        Using dialog As New RegistryBrowserDialog()
            dialog.Description = "Choose a registry key."
            If dialog.ShowDialog() = DialogResult.OK Then
                Console.WriteLine(dialog.RegistryPath)
            Else
                Console.WriteLine("No key was chosen.")
            End If
        End Using
    End Sub

End Module
