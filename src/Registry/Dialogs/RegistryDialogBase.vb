' A Windows Forms dialog that shows registry machines and their hives as a tree, and lets the user
' create, rename, delete, copy the name of and export keys through two context menus. Right clicks
' pick the machine or hive menu and set the expand/collapse caption from the node's state. A
' finished label edit renames the key in the registry and then rewrites the stored path of every
' descendant node. A search passes WorkerThreadProc to the search dialog; it turns the searcher's
' events on and blocks on an AutoResetEvent until a match, completion or dialog closing sets it.
' Each registry change asserts an unrestricted RegistryPermission and reverts it in a Finally
' block.
Imports System
Imports System.IO
Imports System.Globalization
Imports System.Diagnostics
Imports System.Threading

Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Reflection

Imports System.Security
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

Namespace RenroNor.Registry.Dialogs
''' <summary>
''' The constructor is Protected, so instances come only from derived forms; all handlers share the
''' tree, menus, status bar and searcher set up by the designer.
''' </summary>
Public Class RegistryDialogBase
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When True, ShowSearchDialog greys the tree background while it sets up a search and restores
    ''' it in its Finally block.
    ''' </summary>
    Private _enabledHidingTree As Boolean
    ''' <summary>
    ''' Split of the current match path, cached by GetPathSegments; Nothing means the next call
    ''' splits again, so OnRegistrySearcherMatched clears it after every match.
    ''' </summary>
    Private pathSegments() As String
    ''' <summary>
    ''' Created anew by ShowEditSearchDialog, waited on by WorkerThreadProc and set by
    ''' ReleaseSearchWorkerThread, so a search dialog must be shown before any release is called.
    ''' </summary>
    Private autoResetEvent As AutoResetEvent

    ''' <summary>
    ''' InitializeComponent must run before any handler touches the designer controls.
    ''' </summary>
    Protected Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()

    End Sub

#Region "Properties."

    Public Property EnabledHidingTree() As Boolean
        Get
            Return _enabledHidingTree
        End Get
        Set(ByVal Value As Boolean)
            _enabledHidingTree = Value
        End Set
    End Property

#End Region

#Region "Basic functionality."

    ''' <summary>
    ''' Adds a top-level machine node holding LocalMachine and Users hive nodes, each with an empty
    ''' subkey path; the machine name must be non-empty.
    ''' </summary>
    Protected Sub AddRemoteMachineNodes(ByVal machine As String)
        If machine Is Nothing Then
            Throw New ArgumentNullException("machine")
        End If

        If machine.Length = 0 Then
            Throw New ArgumentException("The remote machine name is not specified.", "machine")
        End If

        Try
            ' Redraw stays suspended until EndUpdate, which both the normal and the Catch path
            ' call, so a failure never leaves the tree frozen.
            Me.registryTree.BeginUpdate()

            'Create remote root node and add subnodes in there.
            Dim root As New TreeNode(machine.Substring(2).ToUpper(), 1, 1)
            ' The caption drops the first two characters of the machine name, so "\\srv1" shows as
            ' "SRV1"; a one-character name makes Substring throw inside the Try, which is then
            ' rethrown.
            root.Nodes.Add(New RegistryTreeNode(machine, RegistryHive.LocalMachine, String.Empty, RegistryDatabase.HiveKeyNames(RegistryHive.LocalMachine)))
            root.Nodes.Add(New RegistryTreeNode(machine, RegistryHive.Users, String.Empty, RegistryDatabase.HiveKeyNames(RegistryHive.Users)))

            Me.registryTree.Nodes.Add(root)
            ' Expanding and selecting the new root shows its two hives at once and updates the
            ' status bar through AfterSelect.
            root.Expand()
            Me.registryTree.SelectedNode = root

            Me.registryTree.EndUpdate()

        Catch
            ' The tree is drawn again, and the caller learns of the error.
            Me.registryTree.EndUpdate()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sets the menu caption to the one registryTree_MouseUp would show for the node's state after
    ''' Toggle: machine and hive nodes use opposite caption order, e.g. an expanded hive node gets
    ''' captions(0) and then collapses.
    ''' </summary>
    Private Sub ExpandCollapseNodeGlobal(ByVal item As MenuItem)
        Dim node As TreeNode = Me.registryTree.SelectedNode

        ' With nothing selected the caption is left as it is and nothing toggles.
        If node Is Nothing Then
            Return
        End If

        Dim itemCaptions() As String = Me.GetCaptions(item)

        If node.Parent Is Nothing Then
            item.Text = If((node.IsExpanded OrElse (item.Text = itemCaptions(0))), menuExtension.GetCaptions(item)(1), itemCaptions(0))
        Else
            item.Text = If((node.IsExpanded OrElse (item.Text = itemCaptions(0))), itemCaptions(0), menuExtension.GetCaptions(item)(1))
        End If

        node.Toggle()
    End Sub

    ''' <summary>
    ''' Uses the cursor position rather than the event arguments; a click on empty space selects
    ''' Nothing, which registryTree_Click then treats as a non-editable selection.
    ''' </summary>
    Private Sub registryTree_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Verify to open the context menu for the specified node.
        Dim point As Point = Me.registryTree.PointToClient(Cursor.Position)

        ' Verify the node using the coordinates of the click point.
        Me.registryTree.SelectedNode = Me.registryTree.GetNodeAt(point)
    End Sub

    ''' <summary>
    ''' Only right clicks open a menu, and only over a node.
    ''' </summary>
    Private Sub registryTree_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Show the associated node context menu item.
        If (e.Button = MouseButtons.Right) Then
            Dim point As New Point(e.X, e.Y)
            Dim node As TreeNode = Me.registryTree.GetNodeAt(point)

            If node Is Nothing Then
                Return
            End If

            ' The point goes from tree coordinates to screen and then to form coordinates, because
            ' the menu is shown relative to the form.
            Dim screenPoint As Point = Me.registryTree.PointToScreen(point)
            Dim clientPoint As Point = Me.PointToClient(screenPoint)
            ' Editable means a RegistryTreeNode below the hive level (machine nodes are level 0
            ' and hives level 1) on a machine that SyntaxValidator does not report as remote.
            Dim isEditable As Boolean = ((node IsNot Nothing) AndAlso ((TypeOf node Is RegistryTreeNode) AndAlso ((DirectCast(node, RegistryTreeNode).Level > 1) AndAlso Not SyntaxValidator.IsRemoteMachine(DirectCast(node, RegistryTreeNode).MachineName))))

            ' The fifth and sixth hive menu items are enabled only for editable nodes.
            Me.hiveMenu.MenuItems(4).Enabled = isEditable
            Me.hiveMenu.MenuItems(5).Enabled = isEditable

            Dim machineHiveMenuItem As MenuItem = Nothing
            Dim contextMenu As ContextMenu = Nothing

            If node.Parent Is Nothing Then
                ' Show the machine node context menu item.
                contextMenu = Me.machineMenu
                machineHiveMenuItem = Me.machineMenu.MenuItems(0)
                ' Machine nodes show captions(1) while collapsed and captions(0) while expanded;
                ' hive nodes use the reverse order.
                machineHiveMenuItem.Text = If(Not node.IsExpanded, Me.GetCaptionAt(machineHiveMenuItem, 1), Me.GetCaptionAt(machineHiveMenuItem, 0))

                ' The first root node cannot be disconnected, which machineMenu_Disconnect_Click
                ' also enforces.
                Me.machineMenu.MenuItems(4).Enabled = Me.registryTree.Nodes(0) IsNot node
            Else
                ' Show the hive key node context menu item except machine node.
                contextMenu = Me.hiveMenu
                machineHiveMenuItem = Me.hiveMenu.MenuItems(0)
                machineHiveMenuItem.Text = If(Not node.IsExpanded, Me.GetCaptionAt(machineHiveMenuItem, 0), Me.GetCaptionAt(machineHiveMenuItem, 1))
            End If

            ' The expand/collapse item is disabled for a node with no children.
            machineHiveMenuItem.Enabled = node.FirstNode IsNot Nothing
            contextMenu.Show(Me, clientPoint)
        End If
    End Sub

    Private Function GetCaptionAt(ByVal item As MenuItem, ByVal index As Integer) As String
        Return Me.GetCaptions(item)(index)
    End Function

    ''' <summary>
    ''' Every caption swap needs at least two captions; fewer throws InvalidOperationException
    ''' instead of an index error.
    ''' </summary>
    Private Function GetCaptions(ByVal item As MenuItem) As String()
        Dim captions As String() = menuExtension.GetCaptions(item)

        If captions.Length < 2 Then
            Throw New InvalidOperationException("The missing menu item captions or their number does not allow to interchange the item text.")
        End If
        Return captions
    End Function

    ''' <summary>
    ''' Left clicks set the two hive menu items from the selected node's level alone.
    ''' </summary>
    Private Sub registryTree_Click(ByVal sender As Object, ByVal e As EventArgs)
        If (Me.registryTree.SelectedNode IsNot Nothing) AndAlso _
            ((TypeOf Me.registryTree.SelectedNode Is RegistryTreeNode) AndAlso _
            (CType(Me.registryTree.SelectedNode, RegistryTreeNode).Level > 1)) Then
            Me.hiveMenu.MenuItems(4).Enabled = True
            Me.hiveMenu.MenuItems(5).Enabled = True
        Else
            Me.hiveMenu.MenuItems(4).Enabled = False
            Me.hiveMenu.MenuItems(5).Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Both buttons only close the form; neither sets a DialogResult here.
    ''' </summary>
    Private Sub btnOkey_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal ea As EventArgs)
        Me.Close()
    End Sub

    Private Sub registryTree_AfterLabelEdit(ByVal sender As Object, ByVal ea As NodeLabelEditEventArgs)
        ' A Nothing label means the edit ended with no change, so only label editing is turned
        ' off.
        If ea.Label Is Nothing Then
            Me.registryTree.LabelEdit = False
            Return
        End If

        Dim node As RegistryTreeNode = CType(ea.Node, RegistryTreeNode)

        If ea.Label.Length > 0 Then
            Dim parentNode As RegistryTreeNode = DirectCast(node.Parent, RegistryTreeNode)

            ' Validate the new key name.
            Dim permission As New RegistryPermission(PermissionState.Unrestricted)
            ' The assert covers every registry call in the Try; the Finally block reverts it on
            ' every exit, including the early Return.
            permission.Assert()

            Dim baseKey As RegistryKey = Nothing
            Dim subKey As RegistryKey = Nothing

            Try
                ' Opens the parent's hive on the parent's machine; every later path is relative to
                ' this base key.
                baseKey = registryTree.OpenBaseKey( _
                    parentNode.MachineName, parentNode.BaseKey)

                ' If subkey with that name or subkey already exist.
                If baseKey.QueryOnKeyExist( _
                    parentNode.SubKeyPath & Me.registryTree.PathSeparator & ea.Label, _
                    subKey, _
                    (RegistryRights.CreateSubKey Or RegistryRights.EnumerateSubKeys Or RegistryRights.Notify Or RegistryRights.QueryValues Or RegistryRights.ReadPermissions Or RegistryRights.SetValue)) Then

                    ' Check whether the found key is the subkey of the parent (rather than the base key).
                    If subKey.FullName.EndsWith(parentNode.SubKeyPath & Me.registryTree.PathSeparator & ea.Label) Then
                        ' Display the name duplication error message and restart the edit session.           
                        MessageBox.Show(Me, String.Format("Cannot rename {0} key. The specified key name already exists. Type another name and try again.", ea.Label), "Error Renaming Key", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ' Cancelling keeps the old text and BeginEdit restarts editing; the
                        ' Finally block still closes the keys, and LabelEdit stays on.
                        ea.CancelEdit = True
                        node.BeginEdit()
                        Return
                    End If
                End If

                ' Rename the key.
                subKey = baseKey.OpenSubKey(node.SubKeyPath)
                ' The renamed key is closed and reopened under its new path before Flush, so the
                ' flush applies to the key at its new location.
                subKey.RenameKey(RegistryPathBuilder.Combine(parentNode.SubKeyPath, ea.Label))
                subKey.Close()
                subKey = baseKey.OpenSubKey(RegistryPathBuilder.Combine(parentNode.SubKeyPath, ea.Label))
                subKey.Flush()

                ' Rename descendant subkeys paths if exist.
                Dim pending As New Queue(node.Nodes)

                ' A breadth-first walk over all descendants, queueing each child's children after
                ' its own path is fixed.
                While pending.Count > 0
                    Dim child As RegistryTreeNode = DirectCast(pending.Dequeue(), RegistryTreeNode)
                    ' Every occurrence of the node's old path is replaced with the reopened key's
                    ' ShortName; with old path Software\Old and ShortName Software\New,
                    ' Software\Old\A becomes Software\New\A.
                    Dim path As String = child.SubKeyPath.Replace(node.SubKeyPath, subKey.ShortName)
                    child.SetSubKeyPathInternal(path)

                    For Each grandChild As TreeNode In child.Nodes
                        pending.Enqueue(grandChild)
                    Next
                End While

                ' Save the new subkey's path.
                node.SetSubKeyPathInternal(subKey.ShortName)

                ' Complete edit session.
                node.EndEdit(False)

            Catch ex As Exception
                ' The node keeps the name the key still has.
                ea.CancelEdit = True
                ' Any failure during the check or rename cancels the edit, so the node keeps its
                ' old label.
                MessageBox.Show(Me, ex.Message)
            Finally
                CodeAccessPermission.RevertAssert()

                If Not (subKey Is Nothing) Then
                    subKey.Close()
                End If
                If Not (baseKey Is Nothing) Then
                    baseKey.Close()
                End If
            End Try

        Else
            ' The specified key name is empty.
            ea.CancelEdit = True
            ' The message is shown after the edit is cancelled, and the edit then restarts.
            MessageBox.Show(Me, String.Format("Cannot rename {0} key. The specified key name is empty. Type another name and try again.", ea.Label), "Error Renaming Key")
            ' The edit restarts so the user can enter a non-empty name, with LabelEdit kept on.
            node.BeginEdit()
            Return
        End If

        ' Reached after a rename or a caught error, ending label editing until Rename or New Key
        ' turns it on again.
        Me.registryTree.LabelEdit = False
    End Sub

    Private Sub hiveMenu_Expand_Click(ByVal sender As Object, ByVal e As EventArgs)
        ExpandCollapseNodeGlobal(CType(sender, MenuItem))
    End Sub

    Private Sub machineMenu_Collapse_Click(ByVal sender As Object, ByVal ea As EventArgs)
        ExpandCollapseNodeGlobal(CType(sender, MenuItem))
    End Sub

    ''' <summary>
    ''' Picks the lowest "New Key #n" not used by any child, compared case-insensitively; a hit
    ''' raises n and resets i to -1 so the scan restarts at 0, e.g. children "New Key #1" and "new
    ''' key #2" give "New Key #3".
    ''' </summary>
    Private Sub hiveMenu_NewKey_Click(ByVal sender As Object, ByVal ea As EventArgs)
        Const defaultText As String = "New Key #"

        Dim parentNode As RegistryTreeNode = DirectCast(Me.registryTree.SelectedNode, RegistryTreeNode)
        Dim countNr As Integer = 1
        Dim nodeText As String = (defaultText & countNr.ToString())
        Dim i As Integer = 0

        While i < parentNode.Nodes.Count
            If String.Compare(parentNode.Nodes(i).Text, nodeText, True, CultureInfo.InvariantCulture) = 0 Then
                countNr += 1
                i = -1
            End If
            nodeText = (defaultText & countNr.ToString())
            i += 1
        End While

        ' VB treats Nothing as equal to String.Empty, so a hive's child path is the bare name, and
        ' deeper keys join the parent path with the tree's separator.
        Dim path As String = If((parentNode.SubKeyPath = String.Empty OrElse parentNode.SubKeyPath Is Nothing), nodeText, (parentNode.SubKeyPath & Me.registryTree.PathSeparator & nodeText))
        Dim child As New RegistryTreeNode(parentNode.BaseKey, path, nodeText)

        Dim permission As New RegistryPermission(PermissionState.Unrestricted)
        permission.Assert()

        Try
            Using regKey As RegistryKey = Me.registryTree.OpenBaseKey(parentNode.MachineName, parentNode.BaseKey)
                ' The key is created first, so the node is added only if creation succeeded.
                regKey.CreateSubKey(path)
            End Using

            parentNode.Nodes.Add(child)
            parentNode.Expand()
            Me.registryTree.SelectedNode = child

            'Initializes the edit mode.
            Me.registryTree.LabelEdit = True
            If Not child.IsEditing Then
                child.BeginEdit()
            End If

        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Error New Key")
        Finally
            CodeAccessPermission.RevertAssert()
        End Try
    End Sub

    Private Sub hiveMenu_Delete_Click(ByVal sender As Object, ByVal ea As EventArgs)
        ' The node is resolved from the selection before the Try, so only registry errors are
        ' reported in the message box.
        Dim node As RegistryTreeNode = DirectCast(Me.registryTree.SelectedNode, RegistryTreeNode)
        Dim parentNode As RegistryTreeNode = DirectCast(node.Parent, RegistryTreeNode)

        Dim permission As New RegistryPermission(PermissionState.Unrestricted)
        permission.Assert()
        Try
            Using saveKey As RegistryKey = Me.registryTree.OpenBaseKey(parentNode.MachineName, parentNode.BaseKey)
                ' The node is removed only if its key exists and its whole subtree was deleted;
                ' otherwise the tree is left unchanged.
                If saveKey.QueryOnKeyExist(node.SubKeyPath) Then
                    saveKey.DeleteSubKeyTree(node.SubKeyPath)
                    parentNode.Nodes.Remove(Me.registryTree.SelectedNode)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message)
        Finally
            CodeAccessPermission.RevertAssert()
        End Try
    End Sub

    Private Sub hiveMenu_Rename_Click(ByVal sender As Object, ByVal ea As EventArgs)
        If ((Me.registryTree.SelectedNode IsNot Nothing) AndAlso _
            (Me.registryTree.SelectedNode.Parent IsNot Nothing)) Then
            Me.registryTree.LabelEdit = True
            If Not Me.registryTree.SelectedNode.IsEditing Then
                Me.registryTree.SelectedNode.BeginEdit()
            End If
        End If
    End Sub

    Private Sub registryTree_AfterSelect(ByVal sender As Object, ByVal ea As TreeViewEventArgs)
        Try
            ' The status bar shows the node's full path, and its Tag keeps the node for
            ' machineMenu_Disconnect_Click; errors here are ignored.
            Me.statusBar.Panels(0).Text = ea.Node.FullPath
            Me.statusBar.Tag = ea.Node
        Catch
        End Try
    End Sub

    Private Sub machineMenu_Disconnect_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Determine clicked node and remove.
        Dim node As TreeNode = TryCast(Me.statusBar.Tag, TreeNode)

        ' The node comes from the status bar Tag, i.e. the last selected node, and the first root
        ' node is never removed.
        If ((node IsNot Nothing) AndAlso _
            (node IsNot registryTree.Nodes(0))) Then
            registryTree.Nodes.Remove(node)

            'One node for Local Machine is always shown.
            If registryTree.Nodes.Count = 1 Then
                machineMenu_Disconnect.Enabled = False
            End If
        End If
    End Sub

    Private Sub hiveMenu_CopyKeyName_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Copies only the node's display text, not its full registry path.
        System.Windows.Forms.Clipboard.SetDataObject(registryTree.SelectedNode.Text)
    End Sub

    Private Sub hiveMenu_Export_Click(ByVal sender As Object, ByVal ea As EventArgs)
        ' Machine nodes and an empty selection are ignored, since they have no single key to
        ' export.
        If registryTree.SelectedNode Is Nothing OrElse registryTree.SelectedNode.Parent Is Nothing Then
            Return
        End If

        Dim node As RegistryTreeNode = DirectCast(Me.registryTree.SelectedNode, RegistryTreeNode)
        Dim regKey As RegistryKey = Nothing
        Dim regSubKey As RegistryKey = Nothing

        Try
            regKey = Me.registryTree.OpenBaseKey(node.MachineName, node.BaseKey)
            ' The subkey is opened before the file dialog, so an open failure is reported before
            ' the user picks a file.
            regSubKey = regKey.OpenSubKey(node.SubKeyPath)

            If (saveFileDialog1.ShowDialog(Me) = DialogResult.OK) Then
                Cursor.Current = Cursors.WaitCursor
                Me.Refresh()

                Dim textWriter As StreamSequenceWriter = Nothing

                Try
                    Using fileStream As Stream = saveFileDialog1.OpenFile()
                        ' Writes out the contents of the subkey to stream.
                        Dim registrySave As New BinarySerializableRegistryKey()
                        registrySave.CaptureRegistry(regSubKey)

                        textWriter = New StreamSequenceWriter(New BufferedStream(fileStream, 4096))
                        textWriter.AutoFlush = True

                        ' Writes out the preamble to the stream.
                        textWriter.WritePreamble()

                        ' Writes out the registry to the stream.
                        registrySave.WriteOutRegistry(textWriter)
                    End Using
                Finally
                    ' The writer is closed and the cursor reset even when capture or writing
                    ' fails; the outer Catch then reports the error.
                    If Not (textWriter Is Nothing) Then
                        textWriter.Close()
                    End If
                    Cursor.Current = Cursors.Default
                End Try
            End If

        Catch ex As Exception
            MessageBox.Show(Me, ex.Message)
        Finally
            ' Both keys are closed in reverse order of opening, whether or not the export ran.
            If Not (regSubKey Is Nothing) Then
                regSubKey.Close()
            End If
            If Not (regKey Is Nothing) Then
                regKey.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The flags allow a non-public constructor when a derived class passes its own form type.
    ''' </summary>
    Protected Overridable Sub OnFindItemClicked(ByVal sender As Object, ByVal ea As EventArgs)
        Dim flags As BindingFlags = (BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance)
        ShowEditSearchDialog(GetType(RegistryBrowserDialogSearchForm), flags)
    End Sub

    Protected Overridable Sub ShowEditSearchDialog(ByVal formType As Type, ByVal flags As BindingFlags)
        ' A fresh unsignalled event for each search, so a release left over from an earlier search
        ' cannot end the new wait.
        autoResetEvent = New AutoResetEvent(False)

        registrySearcher.HashKey = Me.registryTree.GetHashCode()

        ' Assign startup registry key to start the searcher.
        Dim node As RegistryTreeNode = DirectCast(Me.registryTree.SelectedNode, RegistryTreeNode)
        ' The search starts at the selected node's machine, hive and subkey path; with no
        ' RegistryTreeNode selected the cast or member access fails.
        registrySearcher.StartupNode = New RenroNor.Registry.Design.SelectionNode(node.MachineName, node.BaseKey, node.SubKeyPath)

        ' Shows the search form.
        Dim dialogSearchForm As RegistryBrowserDialogSearchForm = Nothing

        ' Nothing or the base type is built directly; any other type is built by reflection with
        ' this form as its only argument and must derive from RegistryBrowserDialogSearchForm.
        If (formType Is Nothing) OrElse (formType Is GetType(RegistryBrowserDialogSearchForm)) Then
            dialogSearchForm = New RegistryBrowserDialogSearchForm(Me)
        Else
            dialogSearchForm = DirectCast(Activator.CreateInstance(formType, flags, Nothing, New Object() {Me}, Nothing), RegistryBrowserDialogSearchForm)
        End If

        dialogSearchForm.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' The state is cast to the owner window; OnRegistrySearcherCompleted queues it with Nothing,
    ''' so the box has no owner.
    ''' </summary>
    Protected Sub ShowSearchCompletedMessage(ByVal state As Object)
        MessageBox.Show(CType(state, IWin32Window), "Finished searching through the registry.", "Registry Editor", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Protected Sub ReleaseSearchWorkerThread()
        ' Releases WorkerThreadProc's single wait; the event then resets itself.
        autoResetEvent.Set()
    End Sub

    Friend Sub ShowSearchDialog()
        ShowSearchDialog(New RegistrySearchDialog())
    End Sub

    Protected Friend Overridable Sub ShowSearchDialog(ByVal searchDialog As RegistrySearchDialog)
        Try
            ' Greying the background marks the tree as locked while the search is set up.
            If Me.EnabledHidingTree Then
                ' Locks the window of the registry tree alias view.
                registryTree.BackColor = SystemColors.ControlLight
            End If

            registryTree.BeginUpdate()

            ' Starts searching process.
            AddHandler searchDialog.Closing, AddressOf OnRegistrySearchDialogClosing
            ' The Closing handler is attached before the search starts, so closing the dialog
            ' always releases the waiting worker.
            searchDialog.InvokeAsyncMethod(Me, New WaitCallback(AddressOf WorkerThreadProc), New Object() {New Object})

        Catch
            ' The error is supressed; the empty catch is used to avoid of (potential) exceptions.
        Finally
            If Me.EnabledHidingTree Then
                ' Unlocks the window of the registry tree view.
                registryTree.BackColor = SystemColors.Window
            End If

            ' The selected node is scrolled into view and redraw resumes whether or not the search
            ' started.
            registryTree.SelectedNode.EnsureVisible()
            'Inform the control there is no more lengthy work to do.
            registryTree.EndUpdate()
        End Try
    End Sub

    Protected Overridable Sub OnRegistrySearcherCompleted(ByVal sender As Object, ByVal e As EventArgs)
        ReleaseSearchWorkerThread()
        ' The message runs on a pool thread so this handler returns without waiting for the user.
        ThreadPool.QueueUserWorkItem(AddressOf ShowSearchCompletedMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Finds the hive node for the match, then expands the path beneath it down to the matched key
    ''' and selects it.
    ''' </summary>
    Protected Overridable Sub OnRegistrySearcherMatched(ByVal sender As Object, ByVal e As RegistryMatchEventArgs)
        ReleaseSearchWorkerThread()

        Dim counter As Integer = 0
        Dim node As RegistryTreeNode = TryCast(registryTree.SelectedNode, RegistryTreeNode)

        ' Gets the root node to start searching from.
        If (node IsNot Nothing) AndAlso (node.SubKeyPath <> String.Empty) Then
            While node.Level > 1
                node = DirectCast(node.Parent, RegistryTreeNode)
            End While
        End If

        ' Steps through the sibling hives until one has the match's base key.
        While node.BaseKey <> e.BaseKey
            node = DirectCast(node.NextNode, RegistryTreeNode)
        End While

        ' Start consequent matching noded with removing of the last path shortcut.
        Dim matched As Boolean = False
        ExpandNodesInPath(e.SubKeyName, node.Nodes, counter, matched)

        ' discarding out of scope searching for the next wave.
        pathSegments = Nothing
    End Sub

    Private Sub OnRegistrySearchDialogClosing(ByVal sender As Object, ByVal e As CancelEventArgs)
        ReleaseSearchWorkerThread()
    End Sub

    ''' <summary>
    ''' Whichever comes first, match, completion or dialog closing, ends the wait and turns the
    ''' searcher's events off.
    ''' </summary>
    Private Sub WorkerThreadProc(ByVal state As Object)
        ' Turns on the events transmission involving the async call.
        registrySearcher.EnableRaisingEvents = True

        ' Waits for the completed event.
        autoResetEvent.WaitOne()

        ' Turns off the events transmission after searching operation ends.
        registrySearcher.EnableRaisingEvents = False
    End Sub

    ''' <summary>
    ''' The split is cached in pathSegments and reused by every recursive call for the same match, so it
    ''' must be cleared before the next match.
    ''' </summary>
    Private Function GetPathSegments(ByVal path As String) As String()
        ' Once the cache is set, the path argument is ignored until the cache is cleared.
        If pathSegments Is Nothing Then
            pathSegments = path.Split(separators)
        End If
        Return pathSegments
    End Function
    
    ''' <summary>
    ''' Walks one tree level per call: counter indexes the path segment being compared and, like
    ''' matched, is ByRef so recursion and the caller share it; e.g. for Software\Vendor\App,
    ''' Software then Software\Vendor expand, and the node whose path equals the full path is
    ''' selected.
    ''' </summary>
    Private Sub ExpandNodesInPath(ByVal path As String, ByVal nodes As TreeNodeCollection, ByRef counter As Integer, ByRef matched As Boolean)
        Dim segments() As String = GetPathSegments(path)

        Dim i As Integer = 0
        While Not matched AndAlso (nodes IsNot Nothing) AndAlso (i < nodes.Count)
            ' A node whose full subkey path equals the target is selected and stops every level of
            ' the search.
            If (path = CType(nodes(i), RegistryTreeNode).SubKeyPath) Then
                ' Exact path match, therefore the corresponding node will be set as selected.
                Me.registryTree.SelectedNode = nodes(i)
                matched = True
                Return

            Else
                Dim nodeSegments() As String = CType(nodes(i), RegistryTreeNode).SubKeyPath.Split(separators)

                ' Only the segment at the current depth is compared; a match descends into that
                ' node alone and skips its remaining siblings.
                If segments(counter) = nodeSegments(counter) Then
                    If (nodes(i).FirstNode Is Nothing) Then
                        ' Nodes not yet loaded get their children from AddChildNodes before
                        ' expanding, so the next level can be searched.
                        Me.registryTree.AddChildNodes(nodes(i))
                    End If

                    nodes(i).Expand()
                    counter += 1

                    ' Perform the get children of our new expanded node.
                    ExpandNodesInPath(path, nodes(i).Nodes, counter, matched)
                    Return
                End If
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Backslash is the only separator used to split both the target path and each node's path.
    ''' </summary>
    Private Shared ReadOnly separators() As Char = {"\"c}

#End Region

End Class
End Namespace
