Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization
Imports System.Drawing.Design
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports RenroNor.Registry
Imports RenroNor.Registry.Design
Imports RenroNor.Registry.Dialogs

''' <summary>
''' Exercises the design-time editors and type converters of the registry components without a real
''' property grid. GridSite acts as both the descriptor context and the editor service: it takes the
''' editor from the property descriptor and routes the editor's ShowDialog and DropDownControl calls
''' to actions that each test sets, and these run the modal form through the FormDriver. The
''' constructor creates the empty Editor key that the path editor test selects, and Dispose deletes
''' the test tree. The last test converts selection nodes, tree nodes and regular expressions to
''' strings and instance descriptors and back.
''' </summary>
Public Class EditorTests
    Implements IDisposable

    Private ReadOnly driver As New FormDriver()

    Public Sub New()
        RegistryDatabase.CurrentUser.CreateSubKey("Software\RenroNorTests\Editor").Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using user = RegistryDatabase.CurrentUser
            user.DeleteSubKeyTree("Software\RenroNorTests")
        End Using
    End Sub

    ''' <summary>What a property grid hands an editor: the property, and a service that shows the
    ''' editor's dialog or drop-down through the given actions.</summary>
    Private Class GridSite
        Implements ITypeDescriptorContext, IWindowsFormsEditorService

        ''' <summary>
        ''' Set by the test before the editor is used; a call through an unset action throws.
        ''' </summary>
        Public ShowDialogAction As Func(Of Form, DialogResult)
        Public DropDownAction As Action(Of Control)
        Private ReadOnly m_instance As Object
        Private ReadOnly m_property As PropertyDescriptor

        Public Sub New(ByVal instance As Object, ByVal name As String)
            m_instance = instance
            ' The property is looked up by name among the instance's descriptor properties.
            m_property = TypeDescriptor.GetProperties(instance)(name)
        End Sub

        Public ReadOnly Property Editor() As UITypeEditor
            Get
                ' The editor declared for the property, asked for as a UITypeEditor.
                Return CType(m_property.GetEditor(GetType(UITypeEditor)), UITypeEditor)
            End Get
        End Property

        Public ReadOnly Property Container() As IContainer Implements ITypeDescriptorContext.Container
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Instance() As Object Implements ITypeDescriptorContext.Instance
            Get
                Return m_instance
            End Get
        End Property
        Public ReadOnly Property PropertyDescriptor() As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
            Get
                Return m_property
            End Get
        End Property
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            ' Only the editor service is offered; any other service request gets Nothing.
            Return If(serviceType Is GetType(IWindowsFormsEditorService), Me, Nothing)
        End Function
        ''' <summary>
        ''' Set when the editor closes its drop-down, so a test can check that a click left it open.
        ''' </summary>
        Public Closed As Boolean
        Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
            Closed = True
        End Sub
        Public Sub DropDownControl(ByVal control As Control) Implements IWindowsFormsEditorService.DropDownControl
            DropDownAction(control)
        End Sub
        Public Function ShowDialog(ByVal dialog As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
            Return ShowDialogAction(dialog)
        End Function
    End Class

    <Fact>
    Public Sub RegistryPathEditorReturnsTheChosenNode()
        Dim site As New GridSite(New RegistryBrowserDialog(), "RegistryPath")
        ' The editor's dialog is run through the driver: the step opens the tree down to the
        ' Editor key, selects it and presses OK.
        site.ShowDialogAction = Function(form) driver.Run(Function() form.ShowDialog(),
            Function()
                Dim tree = FormDriver.FindControl(Of TreeView)(form, "registryTree")
                ' Index 1 below the machine node is HKEY_CURRENT_USER.
                Dim node As TreeNode = tree.Nodes(0).Nodes(1)
                For Each part As String In {"Software", "RenroNorTests", "Editor"}
                    node.Expand()
                    node = node.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = part)
                Next
                tree.SelectedNode = node
                FormDriver.FindControl(Of Button)(form, "btnOkey").PerformClick()
                Return True
            End Function)
        ' The path editor shows a modal dialog.
        Assert.Equal(UITypeEditorEditStyle.Modal, site.Editor.GetEditStyle(site))
        ' Starting from SelectionNode.Empty, the editor returns a new SelectionNode for the
        ' selected hive and path.
        Dim chosen = Assert.IsType(Of SelectionNode)(site.Editor.EditValue(site, site, SelectionNode.Empty))
        Assert.Equal(New SelectionNode(RegistryHive.CurrentUser, "Software\RenroNorTests\Editor"), chosen)
    End Sub

    <Fact>
    Public Sub RegexEditorReturnsThePatternWithTheFlaggedOptions()
        Dim site As New GridSite(New RegistrySearcher(), "Pattern")
        site.ShowDialogAction = Function(form) driver.Run(Function() form.ShowDialog(),
            Function()
                Dim grid = FormDriver.FindControl(Of PropertyGrid)(form, "regexGrid")
                ' A second site for the Options property of the object that the regex dialog's
                ' grid shows.
                Dim options As New GridSite(grid.SelectedObject, "Options")
                options.DropDownAction = Sub(control)
                                             Dim list = Assert.IsType(Of CheckedListBox)(control)
                                             ' The list starts with the flag of the regex being
                                             ' edited, IgnoreCase, checked.
                                             Assert.True(list.GetItemChecked(list.Items.IndexOf("IgnoreCase")))
                                             list.SetItemChecked(list.Items.IndexOf("Multiline"), True)
                                             ' A click toggles a flag and leaves the drop-down open for the next.
                                             GetType(Control).GetMethod("OnClick", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(list, New Object() {EventArgs.Empty})
                                         End Sub
                ' Reads the current options, edits them and writes the result back, as a property
                ' grid would.
                options.PropertyDescriptor.SetValue(options.Instance, options.Editor.EditValue(options, options, options.PropertyDescriptor.GetValue(options.Instance)))
                ' The click did not close the drop-down.
                Assert.False(options.Closed)
                FormDriver.FindControl(Of TextBox)(form, "txtExpression").Text = "a+b"
                FormDriver.FindControl(Of Button)(form, "btnOkey").PerformClick()
                Return True
            End Function)
        Dim result = Assert.IsType(Of Regex)(site.Editor.EditValue(site, site, New Regex("x", RegexOptions.IgnoreCase)))
        Assert.Equal("a+b", result.ToString())
        ' The typed expression comes back with the original IgnoreCase kept and Multiline added.
        Assert.Equal(RegexOptions.IgnoreCase Or RegexOptions.Multiline, result.Options)
    End Sub

    <Fact>
    Public Sub ConvertersGoToAndFromStringsAndInstanceDescriptors()
        Dim nodeConverter = TypeDescriptor.GetConverter(GetType(SelectionNode))
        ' The text splits into the hive name and the subkey path below it.
        Dim node = CType(nodeConverter.ConvertFrom("HKEY_LOCAL_MACHINE\SOFTWARE\Vendor"), SelectionNode)
        Assert.Equal(RegistryHive.LocalMachine, node.BaseKey)
        Assert.Equal("SOFTWARE\Vendor", node.SubKeyName)
        Assert.Equal("HKEY_LOCAL_MACHINE\SOFTWARE\Vendor", nodeConverter.ConvertToString(node))
        ' A node built from the same hive and path is equal to the converted one and hashes alike,
        ' so the set finds it.
        Assert.Contains(New SelectionNode(RegistryHive.LocalMachine, "SOFTWARE\Vendor"), New HashSet(Of SelectionNode) From {node})
        ' Blank text gives the shared Empty instance itself, and an unknown hive name throws
        ' FormatException.
        Assert.Same(SelectionNode.Empty, nodeConverter.ConvertFrom(" "))
        Assert.Throws(Of FormatException)(Function() nodeConverter.ConvertFrom("HKEY_NOWHERE\x"))
        ' The instance descriptor rebuilds an equal node, and for Empty it gives back the same
        ' shared instance.
        Assert.Equal(node, CType(nodeConverter.ConvertTo(node, GetType(InstanceDescriptor)), InstanceDescriptor).Invoke())
        Assert.Same(SelectionNode.Empty, CType(nodeConverter.ConvertTo(SelectionNode.Empty, GetType(InstanceDescriptor)), InstanceDescriptor).Invoke())

        Dim treeConverter = TypeDescriptor.GetConverter(GetType(RegistryTreeNode))
        ' A parent with a machine name and one child created without one.
        Dim parent As New RegistryTreeNode("\\host", RegistryHive.Users, "S-1", "S-1", New RegistryTreeNode() {New RegistryTreeNode(RegistryHive.Users, "S-1\Child", "Child")})
        Dim copy = CType(CType(treeConverter.ConvertTo(parent, GetType(InstanceDescriptor)), InstanceDescriptor).Invoke(), RegistryTreeNode)
        Assert.Equal("\\host", copy.MachineName)
        ' The rebuilt copy keeps the machine name and rebuilds its child node with that node's
        ' path.
        Assert.Equal("S-1\Child", CType(copy.Nodes(0), RegistryTreeNode).SubKeyPath)
        ' A node made without a machine name comes back with "." as its machine.
        Assert.Equal(".", CType(CType(treeConverter.ConvertTo(copy.Nodes(0), GetType(InstanceDescriptor)), InstanceDescriptor).Invoke(), RegistryTreeNode).MachineName)

        ' The converter is taken from the Pattern property, not from the Regex type.
        Dim regexConverter = TypeDescriptor.GetProperties(GetType(RegistrySearcher))("Pattern").Converter
        ' The rebuilt Regex keeps both the pattern and its options.
        Dim regex = CType(CType(regexConverter.ConvertTo(New Regex("^k", RegexOptions.Singleline), GetType(InstanceDescriptor)), InstanceDescriptor).Invoke(), Regex)
        Assert.Equal("^k", regex.ToString())
        Assert.Equal(RegexOptions.Singleline, regex.Options)
        ' Converting the Regex to a string gives the pattern alone, without its options.
        Assert.Equal("^k", regexConverter.ConvertToString(regex))
    End Sub
End Class
