Imports System.Windows.Forms
Imports RenroNor.Registry
Imports RenroNor.Registry.Dialogs

''' <summary>
''' Drives the registry browser dialog and its tree view against a scratch tree under
''' HKEY_CURRENT_USER. The constructor builds that tree, and Dispose deletes it along with its
''' parent, so each test starts from Alpha (whose child Inner holds Color=blue) and Beta. Each
''' dialog test hands the FormDriver the ShowDialog call, then Opened to locate the form, then step
''' functions that act on the form and return Boolean. Node, Click, Press and Label are the shared
''' helpers for those steps, and all of them read the form field that Opened sets. Context menu
''' items are clicked by position, so the tests depend on that menu's order. Assertions check both
''' the tree and the registry, and some also check the messages the driver collected.
''' </summary>
Public Class BrowserDialogTests
    Implements IDisposable

    ''' <summary>
    ''' Scratch path below HKEY_CURRENT_USER; Dispose deletes its parent Software\RenroNorTests,
    ''' which also removes anything a test adds beside it, such as Gamma or a renamed key.
    ''' </summary>
    Private Const Tree As String = "Software\RenroNorTests\Dialog"
    Private ReadOnly user As RenroNor.Registry.RegistryKey = RegistryDatabase.CurrentUser
    Private ReadOnly driver As New FormDriver()
    ''' <summary>
    ''' Set by Opened once the dialog form is found; TreeView, Node, Click, Press and Label all read
    ''' it, so Opened has to succeed before any of them runs.
    ''' </summary>
    Private form As Form

    Public Sub New()
        ' CreateSubKey also creates the missing Dialog and Alpha keys on the way; Color=blue is
        ' the data the find and export tests look for.
        user.CreateSubKey(Tree & "\Alpha\Inner").SetValue("Color", "blue")
        ' Only the existence of Beta matters, so its key is closed at once.
        user.CreateSubKey(Tree & "\Beta").Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        user.DeleteSubKeyTree("Software\RenroNorTests")
        user.Close()
    End Sub

    Private ReadOnly Property TreeView() As TreeView
        Get
            ' Looked up by control name on the form that Opened found.
            Return FormDriver.FindControl(Of TreeView)(form, "registryTree")
        End Get
    End Property

    ''' <summary>The node of a path below HKEY_CURRENT_USER, expanding the way to it.</summary>
    Private Function Node(ByVal path As String) As TreeNode
        ' The root node stands for the machine and its children are the hives, matched by display
        ' text; First throws when a name is missing, so a wrong path fails the test right here.
        Dim current As TreeNode = TreeView.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "HKEY_CURRENT_USER")
        For Each part As String In path.Split("\"c)
            ' Each level is expanded before its children are searched, opening the path the way a
            ' user would.
            current.Expand()
            current = current.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = part)
        Next
        Return current
    End Function

    Private Function Opened() As Boolean
        ' Returns False while no form of that name is found, and otherwise keeps the form for the
        ' helpers.
        form = FormDriver.FindForm("RegistryBrowserDialogForm")
        Return form IsNot Nothing
    End Function

    Private Function Click(ByVal index As Integer) As Boolean
        ' The context menu is read by reflection from the form's HiveMenu property and an item is
        ' clicked by position; as the tests show, 0 toggles expansion, 1 makes a new key, 2 opens
        ' the search, 4 deletes, 5 renames, 7 exports and 10 copies the key name.
        CType(form.GetType().GetProperty("HiveMenu").GetValue(form, Nothing), ContextMenu).MenuItems(index).PerformClick()
        ' Returns True so a step can end with the click.
        Return True
    End Function

    Private Function Press(ByVal button As String) As Boolean
        ' The button is found by its control name, here btnOkey or btnCancel.
        FormDriver.FindControl(Of Button)(form, button).PerformClick()
        Return True
    End Function

    <Fact>
    Public Sub TreeListsTheMachineItsHivesAndSubKeys()
        Dim dialog As New RegistryBrowserDialog()
        driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       Dim machine As TreeNode = TreeView.Nodes(0)
                       ' The root node carries the local machine name.
                       Assert.Equal(Environment.MachineName, machine.Text)
                       ' Five hives, in this order; the later tests rely on HKEY_CURRENT_USER
                       ' being the second.
                       Assert.Equal(New String() {"HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE", "HKEY_USERS", "HKEY_CURRENT_CONFIG"},
                                    machine.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                       ' Only the two keys made by the constructor appear under the scratch path.
                       Assert.Equal(New String() {"Alpha", "Beta"}, Node(Tree).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                       Return Press("btnCancel")
                   End Function)
    End Sub

    <Fact>
    Public Sub OkGivesTheChosenKeyAndCancelLeavesIt()
        Dim dialog As New RegistryBrowserDialog()
        ' Run returns what ShowDialog returned, so OK here means the OK button closed the dialog.
        Assert.Equal(DialogResult.OK, driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       TreeView.SelectedNode = Node(Tree & "\Alpha\Inner")
                       Return Press("btnOkey")
                   End Function))
        ' The path string joins the hive name to the subkey path:
        ' HKEY_CURRENT_USER\Software\RenroNorTests\Dialog\Alpha\Inner.
        Assert.Equal("HKEY_CURRENT_USER\" & Tree & "\Alpha\Inner", dialog.RegistryPath.ToString())
        Assert.Equal(RegistryHive.CurrentUser, dialog.RegistryPath.BaseKey)

        ' The same dialog instance is shown a second time.
        Assert.Equal(DialogResult.Cancel, driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       TreeView.SelectedNode = Node(Tree & "\Beta")
                       Return Press("btnCancel")
                   End Function))
        ' Cancel leaves RegistryPath as the earlier OK set it, even though Beta was selected this
        ' time.
        Assert.Equal("HKEY_CURRENT_USER\" & Tree & "\Alpha\Inner", dialog.RegistryPath.ToString())
    End Sub

    ''' <summary>Types a label into the node's edit box and ends the edit.</summary>
    Private Function Label(ByVal text As String) As Boolean
        Dim editing As TreeNode = TreeView.SelectedNode
        ' Label expects the node to be in label edit already, as the New Key and Rename items
        ' leave it.
        Assert.True(editing.IsEditing)
        ' The edit box is the tree's only TextBox child; Single throws if there is not exactly
        ' one.
        TreeView.Controls.OfType(Of TextBox)().Single().Text = text
        ' Passing False commits the typed text instead of cancelling it.
        editing.EndEdit(False)
        Return True
    End Function

    <Fact>
    Public Sub NewKeyRenameAndDeleteChangeTheRegistry()
        Dim dialog As New RegistryBrowserDialog()
        driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       TreeView.SelectedNode = Node(Tree)
                       Return Click(1)
                   End Function,
                   Function()
                       ' The new key is named "New Key #1", exists in the registry at once, and is
                       ' left selected for its label edit.
                       Assert.Equal("New Key #1", TreeView.SelectedNode.Text)
                       Assert.True(user.QueryOnKeyExist(Tree & "\New Key #1"))
                       Return Label("Gamma")
                   End Function,
                   Function()
                       ' Committing the label Gamma renames the registry key, so the default name
                       ' is gone.
                       Assert.False(user.QueryOnKeyExist(Tree & "\New Key #1"))
                       Assert.True(user.QueryOnKeyExist(Tree & "\Gamma"))
                       Assert.Equal("Gamma", TreeView.SelectedNode.Text)
                       TreeView.SelectedNode = Node(Tree & "\Alpha")
                       ' Deleting Alpha takes its subkey Inner with it, in the registry and in the
                       ' tree, leaving Beta and Gamma.
                       Click(4)
                       Assert.False(user.QueryOnKeyExist(Tree & "\Alpha"))
                       Assert.Equal(New String() {"Beta", "Gamma"}, Node(Tree).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                       Return Press("btnCancel")
                   End Function)
        ' No message was recorded during the whole run.
        Assert.Empty(driver.Messages)
    End Sub

    <Fact>
    Public Sub RenameKeepsEveryKeyBelowAddressable()
        ' Gives Alpha a second child, Other, beside Inner.
        user.CreateSubKey(Tree & "\Alpha\Other").Close()
        Dim dialog As New RegistryBrowserDialog()
        driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       ' Opens the path down to Other before the rename, so that node already
                       ' exists when Alpha is renamed.
                       Node(Tree & "\Alpha\Other")
                       TreeView.SelectedNode = Node(Tree & "\Alpha")
                       Return Click(5)
                   End Function,
                   Function() Label("Pommes"),
                   Function()
                       ' After Alpha is renamed to Pommes, Other is reached and deleted under the
                       ' new name, and Inner is still there.
                       TreeView.SelectedNode = Node(Tree & "\Pommes\Other")
                       Click(4)
                       Assert.False(user.QueryOnKeyExist(Tree & "\Pommes\Other"))
                       Assert.Equal(New String() {"Inner"}, Node(Tree & "\Pommes").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                       Return Press("btnCancel")
                   End Function)
        Assert.Empty(driver.Messages)
    End Sub

    <Fact>
    Public Sub RenameRefusesAnEmptyOrExistingName()
        Dim dialog As New RegistryBrowserDialog()
        driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       TreeView.SelectedNode = Node(Tree & "\Beta")
                       Return Click(5)
                   End Function,
                   Function() Label(""),
                   Function() Click(5),
                   Function() Label("Alpha"),
                   Function()
                       ' Both the empty name and the existing sibling name Alpha are refused, each
                       ' with its own "Error Renaming Key" message.
                       Assert.Equal(New String() {"Error Renaming Key", "Error Renaming Key"}, driver.Messages.ToArray())
                       ' Beta keeps its name in the tree and in the registry, and Alpha's subtree
                       ' is untouched.
                       Assert.Equal("Beta", TreeView.SelectedNode.Text)
                       Assert.True(user.QueryOnKeyExist(Tree & "\Beta"))
                       Assert.True(user.QueryOnKeyExist(Tree & "\Alpha\Inner"))
                       Return Press("btnCancel")
                   End Function)
    End Sub

    <Fact>
    Public Sub CopiesTheKeyNameAndExportsTheKey()
        Dim dialog As New RegistryBrowserDialog()
        ' A unique temp file name without an extension.
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       TreeView.SelectedNode = Node(Tree & "\Alpha")
                       ' Copy puts only the bare key name on the clipboard, not its path.
                       Click(10)
                       Assert.Equal("Alpha", Clipboard.GetText())
                       ' Export opens a save dialog, which the next step fills in.
                       Return Click(7)
                   End Function,
                   Function()
                       Dim save As Form = FormDriver.FindForm("DialogForm")
                       ' Returns False while the save dialog is not yet found.
                       If save Is Nothing Then Return False
                       ' The file name box is taken to be the first combo box that is still empty.
                       save.Controls.OfType(Of ComboBox)().First(Function(c) c.Text = "").Text = file
                       ' The save adds .reg to the typed name, so the path is extended to match
                       ' before the file is read.
                       file &= ".reg"
                       save.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                       Return True
                   End Function,
                   Function() Press("btnCancel"))
        Try
            Dim nl = Environment.NewLine
            ' The export has a header line and a blank line, then each key in brackets with its
            ' values as "name"="data", with a blank line between keys; it starts at the chosen key
            ' and includes its subkeys.
            Assert.Equal("Windows Registry Editor Version 5.00" & nl & nl &
                         "[HKEY_CURRENT_USER\" & Tree & "\Alpha]" & nl & nl &
                         "[HKEY_CURRENT_USER\" & Tree & "\Alpha\Inner]" & nl & """Color""=""blue""" & nl, IO.File.ReadAllText(file))
        Finally
            ' Done in Finally so the temp file is deleted even when the comparison fails.
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a step that fills in and submits the search form; keysOnly clears both the Values and
    ''' the Data boxes, so only key names are searched.
    ''' </summary>
    Private Function Find(ByVal text As String, Optional ByVal keysOnly As Boolean = False) As Func(Of Boolean)
        Return Function()
                   Dim search As Form = FormDriver.FindForm("RegistryBrowserDialogSearchForm")
                   ' Returns False until the search form has appeared.
                   If search Is Nothing Then Return False
                   FormDriver.FindControl(Of TextBox)(search, "txtInput").Text = text
                   FormDriver.FindControl(Of CheckBox)(search, "chkValues").Checked = Not keysOnly
                   FormDriver.FindControl(Of CheckBox)(search, "chkData").Checked = Not keysOnly
                   FormDriver.FindControl(Of Button)(search, "btnFind").PerformClick()
                   Return True
               End Function
    End Function

    <Fact>
    Public Sub FindSelectsAMatchOrSaysThereIsNone()
        Dim dialog As New RegistryBrowserDialog()
        driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       TreeView.SelectedNode = Node(Tree)
                       Return Click(2)
                   End Function,
                   Find("blue"),
                   Function()
                       ' Returns False while the selection is not yet the match Inner.
                       If TreeView.SelectedNode.Text <> "Inner" Then Return False
                       ' SubKeyPath is the path below the hive, without the hive name.
                       Assert.Equal(Tree & "\Alpha\Inner", CType(TreeView.SelectedNode, RegistryTreeNode).SubKeyPath)
                       ' The parents of the found node are expanded so that it is visible.
                       Assert.True(TreeView.SelectedNode.Parent.IsExpanded)
                       TreeView.SelectedNode = Node(Tree & "\Alpha")
                       ' The second search starts from Alpha and looks at key names only; none
                       ' contains "blue", so it ends in a message.
                       Return Click(2)
                   End Function,
                   Find("blue", True),
                   Function() driver.Messages.Count > 0,
                   Function() Press("btnCancel"))
        ' Exactly one message was recorded, "Registry Editor".
        Assert.Equal(New String() {"Registry Editor"}, driver.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub SearcherStartsAgainFromItsOwnEvents()
        ' Gives Beta the same data, so one pass of the search finds two matches.
        user.OpenSubKey(Tree & "\Beta", True).SetValue("Color", "blue")
        ' Searches data only, from the scratch tree on the local machine ".", with MultipleSearch
        ' on.
        Dim searcher As New RegistrySearcher() With {.MultipleSearch = True, .Filter = SearchFilters.Data, .Pattern = New System.Text.RegularExpressions.Regex("blue"),
                                                     .StartupNode = New RenroNor.Registry.Design.SelectionNode(".", RegistryHive.CurrentUser, Tree)}
        Dim events As New List(Of String)
        Dim done As New Threading.ManualResetEvent(False)
        AddHandler searcher.Matched, Sub(sender, e)
                                         events.Add(e.SubKeyName)
                                         ' Raising events is turned on again inside each Matched
                                         ' handler, which is what this test exercises.
                                         searcher.EnableRaisingEvents = True
                                     End Sub
        AddHandler searcher.Completed, Sub(sender, e)
                                           events.Add("completed")
                                           ' After the first pass three events are recorded, so
                                           ' the search is started again; after the second pass
                                           ' there are six, and done is set.
                                           If events.Count < 6 Then searcher.EnableRaisingEvents = True Else done.Set()
                                       End Sub
        searcher.EnableRaisingEvents = True
        ' Fails if both passes have not finished within 5000 ms.
        Assert.True(done.WaitOne(5000))
        Dim once = New String() {Tree & "\Alpha\Inner", Tree & "\Beta", "completed"}
        ' Both passes report the same two matches in the same order, Inner before Beta, and each
        ' ends with completed.
        Assert.Equal(once.Concat(once), events)
    End Sub

    <Fact>
    Public Sub TreeViewAloneShowsTheSameTree()
        Using host As New Form(), view As New RegistryTreeView()
            host.Controls.Add(view)
            host.Show()
            ' Index 1 under the machine node is HKEY_CURRENT_USER.
            Dim hive As TreeNode = view.Nodes(0).Nodes(1)
            Assert.Equal("HKEY_CURRENT_USER", hive.Text)
            For Each part As String In Tree.Split("\"c)
                hive.Expand()
                hive = hive.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = part)
            Next
            ' The control on its own lists the same two scratch keys as the dialog does.
            Assert.Equal(New String() {"Alpha", "Beta"}, hive.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
            hive.Expand()
            ' Inner is already listed under Alpha after its parent, the scratch key, is expanded.
            Assert.Equal("Inner", hive.Nodes(0).Nodes(0).Text)

            ' A machine whose name only starts with this one's is another machine, out of reach here.
            Dim remote As New TreeNode("elsewhere")
            ' The machine name with "2" appended, with the hive root as an empty subkey path.
            remote.Nodes.Add(New RegistryTreeNode("\\" & Environment.MachineName & "2", RegistryHive.CurrentUser, String.Empty, "HKEY_CURRENT_USER"))
            view.Nodes.Add(remote)
            remote.Expand()
            ' Expanding it lists no keys.
            Assert.Equal(0, remote.Nodes(0).Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ExpandItemTogglesTheSelectedKey()
        Dim dialog As New RegistryBrowserDialog()
        driver.Run(Function() dialog.ShowDialog(),
                   AddressOf Opened,
                   Function()
                       Dim alpha As TreeNode = Node(Tree & "\Alpha")
                       TreeView.SelectedNode = alpha
                       ' The expand item opens the selected key and lists its child Inner.
                       Click(0)
                       Assert.True(alpha.IsExpanded)
                       Assert.Equal("Inner", alpha.Nodes(0).Text)
                       ' A second click on the same item collapses it again.
                       Click(0)
                       Assert.False(alpha.IsExpanded)
                       Return Press("btnCancel")
                   End Function)
    End Sub
End Class
