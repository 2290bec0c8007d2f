' A modal design-time editor that lets a property value be picked with the shell folder browser.
' The browser is created and set up on the first edit and kept in a field, so later edits reuse
' the same instance. Its ResourcePath becomes the new value only when the dialog reports OK.
Imports System
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms

Namespace RenroNor.ComponentModel.Design

    Partial Friend Class FolderNameEditor
        Inherits UITypeEditor

        Private m_folderBrowser As FolderBrowser

        Friend Overridable ReadOnly Property Browser() As FolderBrowser
            Get
                Return Me.m_folderBrowser
            End Get
        End Property

        Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object

            Dim result As DialogResult

            ' Created lazily, so InitializeDialog runs once per editor; later edits keep whatever
            ' ResourcePath the previous confirmed pick left.
            If Me.m_folderBrowser Is Nothing Then
                Me.m_folderBrowser = New FolderBrowser()
                Me.InitializeDialog(Me.m_folderBrowser)
            End If

            result = Me.m_folderBrowser.ShowDialog()

            ' Cancel, or a failed shell call, hands back the incoming value untouched, so the
            ' property stays as it was.
            If result <> DialogResult.OK Then
                Return value
            End If

            Return Me.m_folderBrowser.ResourcePath

        End Function

        ''' <summary>
        ''' MachineBrowserDialog.Reset also calls this to apply the same defaults to its own browser
        ''' before changing its options.
        ''' </summary>
        Protected Friend Overridable Sub InitializeDialog(folderBrowser As FolderBrowser)
            folderBrowser.StartLocation = FolderBrowserFolder.Desktop
            folderBrowser.Style = FolderBrowserStyles.RestrictToDomain
            folderBrowser.InternalOptions = BrowseInfos.NewDialogStyle
            folderBrowser.Description = String.Empty
            folderBrowser.ResourcePath = String.Empty
        End Sub

        Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

    End Class

End Namespace
