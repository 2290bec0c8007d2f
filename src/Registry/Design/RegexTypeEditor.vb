' Supplies a modal design-time editor for Regex-valued properties by showing a RegexEditorDialog
' through the host's IWindowsFormsEditorService. EditValue builds the dialog, lets
' InitializeDialog shrink it, and seeds it with the current pattern and options. It returns the
' dialog's RegularExpression only when the user confirms; otherwise the incoming value comes back
' unchanged. GetEditStyle reports Modal, so the property grid offers the button that leads to
' EditValue.
Imports RenroNor.ComponentModel.Design

Namespace RenroNor.Registry.Design
    Friend Class RegexTypeEditor
        Inherits System.Drawing.Design.UITypeEditor

#Region " Fields "

        ''' <summary>
        ''' Lives only for the span of one EditValue call; it is set back to Nothing at the end, so
        ''' every edit starts from a freshly built dialog.
        ''' </summary>
        Private dialogForm As RenroNor.ComponentModel.Design.RegexEditorDialog

#End Region

#Region " System.Drawing.Design.UITypeEditor Implementation "

        Public Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As [Object]
            ' Without a context instance or a service provider there is nothing to edit against,
            ' so the value passes through untouched.
            If context IsNot Nothing AndAlso context.Instance IsNot Nothing AndAlso provider IsNot Nothing Then
                Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService = CType(provider.[GetService](GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)
                If editorService Is Nothing Then
                    Return value
                End If

                If dialogForm Is Nothing Then
                    dialogForm = New RegexEditorDialog
                    Me.InitializeDialog(dialogForm)

                    ' A missing or non-Regex value falls back to an empty pattern, so ToString and
                    ' Options below always have an instance to read.
                    Dim regEx As System.Text.RegularExpressions.Regex = If(value IsNot Nothing AndAlso TypeOf (value) Is System.Text.RegularExpressions.Regex, DirectCast(value, System.Text.RegularExpressions.Regex), New System.Text.RegularExpressions.Regex(String.Empty))
                    dialogForm.SetValuesInternal(regEx.ToString, regEx.Options)
                End If

                ' Cancel, or any result other than OK, leaves value as it was passed in.
                If dialogForm.ShowEditorDialog(editorService) = System.Windows.Forms.DialogResult.OK Then
                    value = dialogForm.RegularExpression
                End If

                ' reset editor
                dialogForm.Close()
                dialogForm.Dispose()
                dialogForm = Nothing
            End If
            Return value
        End Function

        ''' <summary>
        ''' reduces the size of dialogForm and its buttons
        ''' </summary>
        Protected Overridable Sub InitializeDialog(ByVal dialogForm As RegexEditorDialog)
            If dialogForm Is Nothing Then
                Throw New ArgumentNullException("dialogForm")
            End If

            dialogForm.Height = Convert.ToInt32(dialogForm.Height * 0.9)
            ' A 23-pixel button gives Convert.ToInt32(20.7) = 21, minus 1, so 20 pixels.
            dialogForm.btnCancel.Height = Convert.ToInt32(dialogForm.btnCancel.Height * 0.9) - 1
            dialogForm.btnOkey.Height = Convert.ToInt32(dialogForm.btnOkey.Height * 0.9) - 1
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
