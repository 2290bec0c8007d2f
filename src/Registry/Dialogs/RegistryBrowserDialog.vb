' Wraps RegistryBrowserDialogForm as a CommonDialog component, so code and the designer can show a
' registry key picker through ShowDialog. One form is created in the constructor and reused across
' runs. Description is stored locally and pushed to the form only when RunDialog starts. The
' chosen path comes back as a SelectionNode in RegistryPath, which the designer edits through
' SelectionNodeEditor.
Imports RenroNor.Registry.Design
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.ComponentModel.Design

Namespace RenroNor.Registry.Dialogs
    <ToolboxItem(True), ToolboxItemFilter("System.Windows.Forms", ToolboxItemFilterType.Require), _
     DefaultProperty("Description"), DefaultEvent("HelpRequest"), _
     System.Drawing.ToolboxBitmap(GetType(RenroNor.Registry.RegistryKey), "RegistryBrowserDialog.bmp"), _
     Designer(GetType(RegistryComponentDesigner), GetType(System.ComponentModel.Design.ComponentDesigner))> _
    Public NotInheritable Class RegistryBrowserDialog
        Inherits System.Windows.Forms.CommonDialog

#Region " Fields "

        Private m_browser As RegistryBrowserDialogForm
        Private m_remoteMachine As String
        Private m_descriptionText As String
        ''' <summary>
        ''' Stays Nothing until an OK run or a RegistryPath assignment, and Reset does not clear it.
        ''' </summary>
        Private m_selectedNode As RenroNor.Registry.Design.SelectionNode

#End Region

#Region " Constructors "

        Public Sub New()
            MyBase.New()
            Me.m_browser = New RegistryBrowserDialogForm
            Me.Reset()
        End Sub

#End Region

        ''' <summary>
        ''' CommonDialog.ShowDialog calls this with the owner's handle; wrapping the handle lets the
        ''' form be shown modally over a window known only by its HWND.
        ''' </summary>
        Protected Overrides Function RunDialog(ByVal hWndOwner As IntPtr) As Boolean
            Me.m_browser.Text = "Registry Browser"
            Me.m_browser.Description = m_descriptionText
            Dim result As System.Windows.Forms.DialogResult = Me.m_browser.ShowDialog(New RenroNor.Windows.Forms.WindowWrapper(hWndOwner))
            ' Parsed only on OK, so RegistryPath stays as it was when the user cancels.
            If result = System.Windows.Forms.DialogResult.OK Then m_selectedNode = RenroNor.Registry.Design.SelectionNode.Parse(Me.m_browser.ResourcePath)
            Return result = System.Windows.Forms.DialogResult.OK
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The form is disposed only on explicit disposal, not from a finalizer.
            If disposing Then Me.m_browser.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overloads Overrides Sub Reset()
            m_descriptionText = String.Empty
            ' Pushes the empty description straight to the form, unlike the Description setter,
            ' which leaves the form alone until RunDialog.
            Me.m_browser.Description = m_descriptionText
            Me.m_browser.ResourcePath = String.Empty
            Me.m_remoteMachine = String.Empty
        End Sub

#Region " Properties "

        <Category("Registry Browsing"), Browsable(True), DefaultValue(""), Localizable(True), _
         Description("The string that is displayed above the tree view control in the dialog box." & _
                     " The string can be used to specify instructions to the user.")> _
        Public Property Description() As String
            Get
                Return m_descriptionText
            End Get
            Set(ByVal value As String)
                ' Nothing is stored as an empty string, so the getter never returns Nothing.
                m_descriptionText = If(value Is Nothing, String.Empty, value)
            End Set
        End Property

        <Browsable(True), DefaultValue(CStr(Nothing)), Category("Registry Browsing"), Localizable(True), _
         Editor(GetType(SelectionNodeEditor), GetType(UITypeEditor))> _
        Public Property RegistryPath() As SelectionNode
            Get
                Return m_selectedNode
            End Get
            Set(ByVal value As SelectionNode)
                ' Nothing becomes SelectionNode.Empty, so an assignment never stores Nothing; the
                ' getter can still return Nothing before the first assignment or OK run.
                value = If(value Is Nothing, RenroNor.Registry.Design.SelectionNode.Empty, value)
                ' Compares references only, so an equal but distinct node is still stored.
                If m_selectedNode Is value Then
                    Return
                End If
                m_selectedNode = value
            End Set
        End Property

#End Region

    End Class
End Namespace
