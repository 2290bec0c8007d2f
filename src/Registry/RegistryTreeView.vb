' Shows the registry as a tree control that loads keys lazily, one level ahead of what the user
' has expanded. The shared constructor builds, once, a root node for the local machine with one
' child per hive listed. Each control clones that root when its window handle is created and
' clears it when the handle is destroyed. Expanding a node reads the sub-keys of each of its
' children, so they show whether they can be opened, and a key that refuses access gets its own
' icon. RegistryTreeNode carries the machine, hive and sub-key path of each node and serializes
' them together with its children.
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports System.Runtime.Serialization
Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Environment
Imports RenroNor.Registry.Design

Namespace RenroNor.Registry

#Region "RegistryTreeView"

    <ToolboxItem(True), ToolboxBitmap(GetType(RegistryTreeView), "RegistryTreeView.bmp")>
    <DesignerAttribute(GetType(RegistryTreeViewDesigner), GetType(ControlDesigner)), ToolboxItemFilter("System.Windows.Forms", ToolboxItemFilterType.Require)>
    Public Class RegistryTreeView : Inherits TreeView

        ''' <summary>
        ''' Seven slots indexed by masked hive value; the shared constructor never fills slots 4 and
        ''' 6, which stay Nothing.
        ''' </summary>
        Friend Shared ReadOnly HiveNodes(6) As RegistryTreeNode
        Friend Shared ReadOnly HiveValues() As Integer = _
            CType([Enum].GetValues(GetType(RegistryHive)), Integer())
        Friend Shared ReadOnly LocalMachineNode As TreeNode

        Shared Sub New()
            LocalMachineNode = New TreeNode(Environment.MachineName, 0, 0)

            Dim hiveValue As Integer, index As Integer
            For Each hiveValue In HiveValues
                ' Clearing the top four bits turns a hive value into a slot number, for example
                ' &H80000003 into 3. Values that mask to 4 or to more than 5 are skipped, so only
                ' slots 0 to 3 and 5 can be filled.
                index = hiveValue And Not &HF0000000

                Select Case index
                    Case Is < 0, 4, Is > 5
                        Continue For

                End Select

                ' Each hive node takes the local-machine constructor, so its machine is "." and
                ' its sub-key path empty.
                HiveNodes(index) = New RegistryTreeNode( _
                    CType(hiveValue, RegistryHive), String.Empty, RegistryDatabase.HiveKeyNames(CType(hiveValue, RegistryHive)))
                LocalMachineNode.Nodes.Add(HiveNodes(index))
            Next hiveValue
        End Sub

        Public Sub New()
            Me.Width *= 2
            Me.ImageList = New ImageList()

            Dim T As Type = GetType(RegistryTreeView)

            ' Windows 2000 and non-NT systems get the first bitmap set, all others the _XP set. In
            ' both sets the order fixes the indexes: 0 machine, 1 remote machine, 2 and 3 the
            ' closed and open folders RegistryTreeNode uses, and 4 the closed folder for a denied
            ' key.
            If CurrentOperatingSystem.Is2000Windows OrElse _
               Not CurrentOperatingSystem.IsNTSystem Then
                Me.ImageList.Images.Add(New Bitmap(T, "Machine.bmp"))
                Me.ImageList.Images.Add(New Bitmap(T, "RemoteMachine.bmp"))
                Me.ImageList.Images.Add(New Bitmap(T, "ClsFold.bmp"))
                Me.ImageList.Images.Add(New Bitmap(T, "OpenFold.bmp"))
                Me.ImageList.Images.Add(New Bitmap(T, "ClsFold_No.bmp"))
            Else
                Me.ImageList.Images.Add(New Bitmap(T, "Machine_XP.bmp"))
                Me.ImageList.Images.Add(New Bitmap(T, "RemoteMachine_XP.bmp"))
                Me.ImageList.Images.Add(New Bitmap(T, "ClsFold_XP.bmp"))
                Me.ImageList.Images.Add(New Bitmap(T, "OpenFold_XP.bmp"))
                Me.ImageList.Images.Add(New Bitmap(T, "ClsFold_XP_No.bmp"))
            End If
        End Sub

        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            ' The tree is built once a handle exists, so Expand in Initialize can raise
            ' BeforeExpand; every recreated handle rebuilds the tree from the registry.
            Me.Initialize()
        End Sub

        Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
            MyBase.OnHandleDestroyed(e)
            ' Clearing here pairs with Initialize, so a new handle never shows nodes left from the
            ' old one.
            Me.Nodes.Clear()
        End Sub

        Protected Overridable Sub Initialize()
            Me.BeginUpdate()
            Me.Nodes.Clear()

            ' The shared node is cloned with its subtree, so filling or expanding nodes in one
            ' control never touches the shared copy or another control.
            Dim machine As TreeNode = CType(LocalMachineNode.Clone(), TreeNode)
            Me.Nodes.Add(machine)
            ' Expand raises BeforeExpand, which loads the first level below each hive while
            ' updates are suspended.
            machine.Expand()

            Me.EndUpdate()
        End Sub

        Protected Friend Overridable Sub AddChildNodes(ByVal nodes As TreeNodeCollection)
            Dim i As Integer = 0
            ' An expanded node keeps its children and the walk goes down into them; a collapsed
            ' node has its own children rebuilt from the registry. A Nothing collection does
            ' nothing.
            While Not nodes Is Nothing AndAlso i < nodes.Count
                If nodes(i).IsExpanded Then
                    Me.AddChildNodes(nodes(i).Nodes)
                Else
                    Me.AddChildNodes(nodes(i))
                End If
                i += 1
            End While
        End Sub

        Protected Friend Overridable Sub AddChildNodes(ByVal node As TreeNode)
            If node Is Nothing Then Throw New ArgumentNullException("node")
            Dim keyNames() As String = Nothing
            Dim baseKey As RegistryKey = Nothing, key As RegistryKey = Nothing

            ' The cast sits outside the Try, so a node that is not a RegistryTreeNode, such as the
            ' machine root, throws InvalidCastException to the caller.
            Dim parentNode As RegistryTreeNode = CType(node, RegistryTreeNode)
            ' Old children are cleared first, so a key that fails to open ends up with none.
            parentNode.Nodes.Clear()
            Try
                baseKey = Me.OpenBaseKey(parentNode.MachineName, parentNode.BaseKey)
                key = baseKey.OpenSubKey(parentNode.SubKeyPath, False)
                keyNames = key.QuerySubKeyNames()
                ' Names are sorted with the default string comparer before the children are added,
                ' which fixes their order on screen.
                System.Array.Sort(keyNames)
                Dim i As Integer
                For i = 0 To keyNames.Length - 1 Step 1
                    Dim childNode As New RegistryTreeNode(parentNode.MachineName, _
                                                    parentNode.BaseKey, _
                                                    RegistryPathBuilder.Combine(key.ShortName, keyNames(i)), _
                                                    keyNames(i))
                    parentNode.Nodes.Add(childNode)
                Next
            Catch ex As Exception
                ' Only an access refusal before the key is open changes the node, to the
                ' denied-folder icon 4; every other failure is swallowed and leaves the node
                ' without children.
                If key Is Nothing AndAlso TypeOf ex Is UnauthorizedAccessException Then
                    parentNode.ImageIndex = 4
                    parentNode.SelectedImageIndex = 4
                End If
            Finally
                If Not key Is Nothing Then key.Close()
                If Not baseKey Is Nothing Then baseKey.Close()
            End Try
        End Sub

        ''' <summary>
        ''' ".", an empty name and the local machine name, with or without "\\" and in any case,
        ''' are opened locally; every other name goes through the remote call.
        ''' </summary>
        Friend Function OpenBaseKey(ByVal machine As String, ByVal baseKey As RegistryHive) As RegistryKey
            If Not SyntaxValidator.IsRemoteMachine(machine) Then
                Return RegistryDatabase.OpenBaseKey(baseKey)

            Else
                Return RegistryDatabase.OpenRemoteBaseKey(baseKey, machine)

            End If
        End Function

        Protected Overrides Sub OnBeforeExpand(ByVal e As TreeViewCancelEventArgs)
            MyBase.OnBeforeExpand(e)
            Me.BeginUpdate()
            ' Loads one level below each child of the node being opened, so each shows whether it
            ' has sub-keys.
            Me.AddChildNodes(e.Node.Nodes)
            Me.EndUpdate()
        End Sub

        ''' <summary>
        ''' Hidden from the property grid and from designer code, so nodes added at design time are
        ''' not stored; the control builds its nodes itself.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
        Public Shadows ReadOnly Property Nodes() As TreeNodeCollection
            Get
                Return MyBase.Nodes
            End Get
        End Property

    End Class

#End Region

#Region "RegistryTreeNode"

    <Serializable(), TypeConverter(GetType(RegistryTreeNodeConverter))> _
    Public Class RegistryTreeNode : Inherits TreeNode : Implements ISerializable

        Private m_baseKey As RegistryHive
        Private m_subKeyPath As String
        Private m_machine As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Rebuilds a node from the entries GetObjectData writes. String.IsInterned gives Nothing
        ''' for a name missing from the intern pool, which matches no Case and is skipped; the
        ''' literal names below are interned, so known names match.
        ''' </summary>
        Friend Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Dim count As Integer = 0
            Dim enumerator As SerializationInfoEnumerator = info.GetEnumerator()

            While enumerator.MoveNext()
                Dim entry As SerializationEntry = enumerator.Current

                Select Case String.IsInterned(entry.Name)
                    Case "PropBag"
                        'Ignore....
                        Continue While
                    Case "MachineName"
                        Me.m_machine = info.GetString(entry.Name)
                    Case "RegistryHive"
                        ' The hive is read back as text and parsed by name, ignoring case.
                        Me.m_baseKey = _
                            CType([Enum].Parse(GetType(RegistryHive), info.GetString(entry.Name), True), RegistryHive)
                    Case "SubKeyPath"
                        Me.m_subKeyPath = info.GetString(entry.Name)
                    Case "Text"
                        Me.Text = info.GetString(entry.Name)
                    Case "ImageIndex"
                        Me.ImageIndex = info.GetInt32(entry.Name)
                    Case "SelectedImageIndex"
                        Me.SelectedImageIndex = info.GetInt32(entry.Name)
                    Case "IsChecked"
                        Me.Checked = info.GetBoolean(entry.Name)
                    Case "UserData"
                        ' UserData is written only when the Tag's type is serializable, and the
                        ' stored value is used as it is.
                        Me.Tag = entry.Value
                    Case Else
                        Continue While
                End Select

                count += 1
            End While

            ' Only recognised property entries were counted; the rest are taken as children stored
            ' under "0", "1" and so on. For example, 7 property entries and 3 children give
            ' MemberCount 10 and count 7, so keys "0" to "2" are read.
            Dim numChildNodes As Integer = info.MemberCount - count
            If numChildNodes < 0 Then
                Throw New SerializationException()
            End If

            Dim index As Integer
            For index = 0 To numChildNodes - 1 Step 1
                Dim childNode As TreeNode = CType(info.GetValue(index.ToString(), GetType(RegistryTreeNode)), RegistryTreeNode)
                Me.Nodes.Add(childNode)
            Next index
        End Sub

        Private Sub ISerializable_GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            info.AddValue("MachineName", Me.MachineName)
            info.AddValue("RegistryHive", Me.BaseKey)
            info.AddValue("SubKeyPath", Me.SubKeyPath)
            info.AddValue("Text", Me.Text)
            info.AddValue("ImageIndex", Me.ImageIndex)
            info.AddValue("SelectedImageIndex", Me.SelectedImageIndex)
            info.AddValue("IsChecked", Me.Checked)

            Dim i As Integer
            For i = 0 To Me.Nodes.Count - 1
                ' Each child is stored under its index as text, the keys the deserializing
                ' constructor reads back.
                info.AddValue(i.ToString(), Me.Nodes(i), GetType(RegistryTreeNode))
            Next i

            If Not Me.Tag Is Nothing AndAlso Me.Tag.GetType().IsSerializable Then
                info.AddValue("UserData", Me.Tag, Me.Tag.GetType())
            End If
        End Sub

        Public Sub New(ByVal baseKey As RegistryHive, ByVal subKeyPath As String, ByVal displayName As String)
            Me.New(".", baseKey, subKeyPath, displayName)
        End Sub

        Public Sub New(ByVal baseKey As RegistryHive, ByVal subKeyPath As String, ByVal displayName As String, _
                       ByVal children As RegistryTreeNode())
            Me.New(".", baseKey, subKeyPath, displayName, children)
        End Sub

        Public Sub New(ByVal machine As String, ByVal baseKey As RegistryHive, ByVal subKeyPath As String, ByVal displayName As String)
            ' Images 2 and 3 are the closed and open folders in the tree's image list.
            MyBase.New(displayName, 2, 3)
            ' The base node is built before validation; a rejected name raises ArgumentException,
            ' and Nothing raises ArgumentNullException from the validator.
            If Not Me.ValidateMachineName(machine) Then _
                Throw New ArgumentException("Invalid network syntax for the specified machine name.", "machine")
            Me.m_machine = machine
            Me.m_baseKey = baseKey
            Me.m_subKeyPath = subKeyPath
        End Sub

        Public Sub New(ByVal machine As String, ByVal baseKey As RegistryHive, ByVal subKeyPath As String, ByVal displayName As String, _
                       ByVal children As RegistryTreeNode())
            MyBase.New(displayName, 2, 3, children)
            If Not Me.ValidateMachineName(machine) Then _
                Throw New ArgumentException("Invalid network syntax for the specified machine name.", "machine")
            Me.m_machine = machine
            Me.m_baseKey = baseKey
            Me.m_subKeyPath = subKeyPath
        End Sub

        Private Function ValidateMachineName(ByVal machine As String) As Boolean
            If machine Is Nothing Then Throw New ArgumentNullException("machine")

            ' Once trimmed, only "." or a name starting with \\ passes: "\\server" is accepted,
            ' while "server" and a blank name are not. The constructors keep the untrimmed value.
            machine = machine.Trim()
            If machine.Equals(String.Empty) Then
                Return False

            ElseIf machine.Equals(".") Then
                Return True

            End If

            Return machine.StartsWith("\\")
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Combines hive, machine and path with XOR; MachineName and SubKeyPath must not be
            ' Nothing, which a parameterless or partly deserialized node can leave them.
            Return Me.BaseKey Xor _
                   Me.MachineName.GetHashCode() Xor _
                   Me.SubKeyPath.GetHashCode()
        End Function

        Public ReadOnly Property Level() As Integer
            Get
                ' Counts ancestors: a root node gives 0, and a hive under the machine node gives
                ' 1.
                Dim count As Integer = 0
                Dim ancestor As TreeNode = Me.Parent
                Do While Not ancestor Is Nothing
                    count += 1
                    ancestor = ancestor.Parent
                Loop
                Return count
            End Get
        End Property

        Public ReadOnly Property BaseKey() As RegistryHive
            Get
                Return Me.m_baseKey
            End Get
        End Property

        Public ReadOnly Property MachineName() As String
            Get
                Return Me.m_machine
            End Get
        End Property

        Public ReadOnly Property SubKeyPath() As String
            Get
                Return Me.m_subKeyPath
            End Get
        End Property

        Friend Sub SetSubKeyPathInternal(ByVal subKeyPath As String)
            Me.m_subKeyPath = subKeyPath
        End Sub

        Public Overrides Function Clone() As Object
            Dim clonedNode As RegistryTreeNode = _
              CType(MyBase.Clone(), RegistryTreeNode)
            ' The base copy knows nothing of these fields, so they are copied here; the cast needs
            ' the base Clone to return a RegistryTreeNode.
            clonedNode.m_baseKey = Me.m_baseKey
            clonedNode.m_subKeyPath = Me.m_subKeyPath
            clonedNode.m_machine = Me.m_machine

            Return clonedNode
        End Function

    End Class

#End Region

End Namespace
