Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports RenroNor.ComponentModel.Design
Imports RenroNor.Registry
Imports RenroNor.Windows.Forms.Design

Namespace RenroNor.Windows.Forms

    ''' <summary>
    ''' Prompts the user to select a network machine
    ''' </summary>
    ''' <remarks>The MachineBrowserDialog allows users to select a machine in a
    ''' a familiar Win32 Explorer-like dialog box. It provides an easy way for
    ''' users to locate a network machine.</remarks>
    <DefaultEvent("HelpRequest"), _
     DefaultProperty("Description"), _
     ToolboxItem(True), _
     ToolboxItemFilter("System.Windows.Forms", ToolboxItemFilterType.Require), _
     ToolboxBitmap(GetType(RegistryKey), "MachineBrowserDialog.bmp"), _
     Designer(GetType(MachineBrowserDialogDesigner))> _
    Public NotInheritable Class MachineBrowserDialog
        Inherits System.Windows.Forms.CommonDialog

        ' the editor for selecting machine names
        Private m_editor As MachineNameEditor = New MachineNameEditor()

        'the browser (aka Windows.Forms.FolderBrowserDialog)
        Private m_browser As MachineNameEditor.MachineBrowser = New MachineNameEditor.MachineBrowser()

        ' used to save the properties
        Private m_descriptionText As String
        Private m_selectedMachine As String

        Public Sub New()
            MyBase.New()
            ' Reset sets up the browser defaults. Without it the description and selected machine
            ' would start as Nothing.
            Reset()
        End Sub

        Protected Overrides Function RunDialog(hWndOwner As IntPtr) As Boolean

            ' set browser properties
            m_browser.Description = m_descriptionText
            ' This replaces the options InitializeDialog set, so only computer browsing is
            ' requested.
            m_browser.InternalOptions = BrowseInfos.BrowseForComputer

            ' show browser
            Dim result As System.Windows.Forms.DialogResult = FolderNameEditor.FolderBrowser.ShowDialogInternal(m_browser, hWndOwner)

            ' save output; a cancelled dialog keeps the machine selected before
            If result = System.Windows.Forms.DialogResult.OK Then m_selectedMachine = m_browser.ResourcePath

            ' return whether the user confirmed the selection
            Return (result = System.Windows.Forms.DialogResult.OK)

        End Function

        Public Overrides Sub Reset()
            ' Restores the editor's default start location, style and options before clearing the
            ' text fields.
            Me.m_editor.InitializeDialog(Me.m_browser)
            Me.m_descriptionText = String.Empty
            Me.m_browser.Description = Me.m_descriptionText
            Me.m_selectedMachine = String.Empty
            Me.m_browser.ResourcePath = Me.m_selectedMachine
        End Sub

        <DefaultValue(""), _
         Description("The string that is displayed above the tree view control in the dialog box. The string can be used to specify instructions to the user."), _
         Category("Machine Browsing"), _
         Localizable(True), _
         Browsable(True)> _
        Public Property Description() As String
            Get
                Return Me.m_descriptionText
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, so the dialog title is never Nothing.
                Me.m_descriptionText = If(value Is Nothing, String.Empty, value)
            End Set
        End Property

        <DefaultValue(""), _
         Description("The network path of the machine first selected in the dialog or the last one selected by the user."), _
         Category("Machine Browsing"), _
         Localizable(True), _
         Browsable(True), _
         Editor(GetType(MachineNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property SelectedMachine() As String
            Get
                Return Me.m_selectedMachine
            End Get
            Set(Value As String)
                ' A bare name gets two leading backslashes, e.g. "srv01" becomes "\\srv01".
                ' Nothing, empty and already-prefixed values are stored as given.
                If Value IsNot Nothing AndAlso Value.Length > 0 AndAlso Not Value.StartsWith("\\") Then
                    Me.m_selectedMachine = "\\" & Value
                Else
                    Me.m_selectedMachine = Value
                End If
            End Set
        End Property

    End Class

End Namespace
