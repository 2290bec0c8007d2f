' Provides a design-time editor that sets a property by letting the user pick a key in a
' RegistryBrowserDialogForm, shown modally through IWindowsFormsEditorService. EditValue creates
' the form and runs the overridable InitializeDialog before showing it. On OK it parses the form's
' ResourcePath into a SelectionNode; any other result returns the incoming value. The form is
' closed, disposed and dropped after each edit, and subclasses adjust it only through
' InitializeDialog.
Imports RenroNor.Registry.Dialogs

Namespace RenroNor.Registry.Design
    Friend Class RegistryKeyEditor
        Inherits System.Drawing.Design.UITypeEditor

#Region " Fields "

        Private dialogForm As RegistryBrowserDialogForm

#End Region

#Region " System.Drawing.Design.UITypeEditor Implementation "

        Public Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As [Object]
            If context IsNot Nothing AndAlso context.Instance IsNot Nothing AndAlso provider IsNot Nothing Then
                Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService = CType(provider.[GetService](GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)
                If editorService Is Nothing Then
                    Return value
                End If

                If dialogForm Is Nothing Then
                    dialogForm = New RegistryBrowserDialogForm
                End If

                ' Runs before every showing. It clears ResourcePath, so the property's current
                ' value is never handed to the browser.
                Me.InitializeDialog(dialogForm)

                If dialogForm.ShowEditorDialog(editorService) = System.Windows.Forms.DialogResult.OK Then
                    Dim resourcePath As String = dialogForm.ResourcePath
                    ' Only the parsed path is returned; once the user confirms, the incoming value
                    ' is discarded.
                    value = SelectionNode.Parse(resourcePath)
                End If

                ' reset editor
                dialogForm.Close()
                dialogForm.Dispose()
                dialogForm = Nothing
            End If
            Return value
        End Function

        Protected Overridable Sub InitializeDialog(ByVal dialogForm As RegistryBrowserDialogForm)
            If dialogForm Is Nothing Then
                Throw New ArgumentNullException("dialogForm")
            End If

            ' reduce new dialog by 10%
            dialogForm.Height = Convert.ToInt32(dialogForm.MinimumSize.Height * 0.9) - 10
            dialogForm.btnCancel.Height = Convert.ToInt32(dialogForm.btnCancel.Height * 0.9) - 1
            dialogForm.btnOkey.Height = Convert.ToInt32(dialogForm.btnOkey.Height * 0.9) - 1
            dialogForm.statusBar.Height = Convert.ToInt32(dialogForm.statusBar.Height * 0.9) - 1
            dialogForm.Description = "Select a key from the Windows™ registry that you want to handle."
            ' Each edit starts from an empty path, whatever the property held before.
            dialogForm.ResourcePath = String.Empty

            ' Forces a repaint so the resized controls and the new description are drawn.
            dialogForm.Invalidate()
        End Sub

        Public Overloads Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            If context IsNot Nothing AndAlso context.Instance IsNot Nothing Then
                Return System.Drawing.Design.UITypeEditorEditStyle.Modal
            Else
                Return MyBase.GetEditStyle(context)
            End If
        End Function

#End Region

    End Class
End Namespace
