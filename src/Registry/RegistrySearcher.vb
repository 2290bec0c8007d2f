Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports RenroNor.Registry.Design

Namespace RenroNor.Registry

    ''' <summary>
    ''' Searches the registry for keys, value names or data that match a pattern. Setting
    ''' EnableRaisingEvents starts a search on a worker thread: it walks the keys below StartupNode
    ''' and, unless ExcludeSiblingNodes, the keys that follow it in its hive, in the order of the
    ''' tree view. The search ends at the first match, raising Matched, or at the end of the walk,
    ''' raising Completed; both on the thread of SynchronizingObject when one is set. With
    ''' MultipleSearch, a search started again from the same StartupNode and HashKey goes on after
    ''' the last match.
    ''' </summary>
    <DefaultEvent("Matched")> Public Class RegistrySearcher
        Inherits Component
        Implements ISupportInitialize

        Private m_multipleSearch As Boolean
        Private m_startupNode As SelectionNode = SelectionNode.Empty
        Private m_synchronizingObject As ISynchronizeInvoke
        Private m_hashKey As Integer
        Private m_pattern As Regex
        Private m_excludeSiblingNodes As Boolean
        Private m_filter As SearchFilters
        Private m_worker As Thread
        Private m_stop As Boolean
        Private m_lastMatch As String
        Private m_lastStart As SelectionNode
        Private m_lastHashKey As Integer

        Public Event Completed As EventHandler
        Public Event Matched As RegistryMatchEventHandler

        Public Sub New()
            MyBase.New()
        End Sub

        Public Property MultipleSearch() As Boolean
            Get
                Return m_multipleSearch
            End Get
            Set(ByVal value As Boolean)
                m_multipleSearch = value
            End Set
        End Property

        Public Property StartupNode() As SelectionNode
            Get
                Return m_startupNode
            End Get
            Set(ByVal value As SelectionNode)
                m_startupNode = value
            End Set
        End Property

        Public Property SynchronizingObject() As ISynchronizeInvoke
            Get
                Return m_synchronizingObject
            End Get
            Set(ByVal value As ISynchronizeInvoke)
                m_synchronizingObject = value
            End Set
        End Property

        ''' <summary>
        ''' Identifies the tree that the search is run for.
        ''' </summary>
        Public Property HashKey() As Integer
            Get
                Return m_hashKey
            End Get
            Set(ByVal value As Integer)
                m_hashKey = value
            End Set
        End Property

        <Editor(GetType(RegexTypeEditor), GetType(UITypeEditor)), TypeConverter(GetType(RegexTypeConverter))> _
        Public Property Pattern() As Regex
            Get
                Return m_pattern
            End Get
            Set(ByVal value As Regex)
                m_pattern = value
            End Set
        End Property

        Public Property ExcludeSiblingNodes() As Boolean
            Get
                Return m_excludeSiblingNodes
            End Get
            Set(ByVal value As Boolean)
                m_excludeSiblingNodes = value
            End Set
        End Property

        Public Property Filter() As SearchFilters
            Get
                Return m_filter
            End Get
            Set(ByVal value As SearchFilters)
                m_filter = value
            End Set
        End Property

        ''' <summary>
        ''' True starts a search from StartupNode; False stops the running one.
        ''' </summary>
        Public Property EnableRaisingEvents() As Boolean
            Get
                Return m_worker IsNot Nothing AndAlso m_worker.IsAlive AndAlso Not m_stop
            End Get
            Set(ByVal value As Boolean)
                m_stop = Not value
                If value AndAlso Not EnableRaisingEvents Then
                    m_worker = New Thread(AddressOf Search)
                    m_worker.IsBackground = True
                    m_worker.Start()
                End If
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Private Sub Search()
            Dim start As SelectionNode = m_startupNode
            Dim path As String = If(start.SubKeyName, String.Empty)
            If m_multipleSearch AndAlso m_lastMatch IsNot Nothing AndAlso start.Equals(m_lastStart) AndAlso m_hashKey = m_lastHashKey Then path = m_lastMatch
            m_lastMatch = Nothing
            Using root As RegistryKey = If(SyntaxValidator.IsRemoteMachine(start.MachineName), _
                    RegistryDatabase.OpenRemoteBaseKey(start.BaseKey, start.MachineName), RegistryDatabase.OpenBaseKey(start.BaseKey))
                If Not SearchTree(root, path, Nothing) Then Return
                ' Then the keys that follow the startup key, level by level up to the hive.
                While Not m_excludeSiblingNodes AndAlso path.Length > 0
                    Dim i As Integer = path.LastIndexOf("\"c)
                    Dim parent As String = If(i < 0, String.Empty, path.Substring(0, i))
                    If Not SearchTree(root, parent, path.Substring(i + 1)) Then Return
                    path = parent
                End While
            End Using
            If Not m_stop Then Raise(CompletedEvent, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Visits the keys below path, depth first in sorted order, starting after the child named
        ''' after; False once the search is to end.
        ''' </summary>
        Private Function SearchTree(ByVal root As RegistryKey, ByVal path As String, ByVal after As String) As Boolean
            Dim names() As String
            Using key As RegistryKey = root.OpenSubKey(path)
                If key Is Nothing Then Return Not m_stop
                names = key.QuerySubKeyNames()
            End Using
            Array.Sort(names)
            For Each name As String In names
                If after IsNot Nothing Then
                    If name = after Then after = Nothing
                    Continue For
                End If
                Dim child As String = RegistryPathBuilder.Combine(path, name)
                If m_stop OrElse Not Visit(root, child, name) OrElse Not SearchTree(root, child, Nothing) Then Return False
            Next
            Return Not m_stop
        End Function

        Private Function Visit(ByVal root As RegistryKey, ByVal path As String, ByVal name As String) As Boolean
            Dim found As MatchType = CType(-1, MatchType)
            If (m_filter And SearchFilters.Key) <> 0 AndAlso m_pattern.IsMatch(name) Then found = MatchType.Key
            If found < 0 AndAlso (m_filter And (SearchFilters.Value Or SearchFilters.Data)) <> 0 Then
                Try
                    Using key As RegistryKey = root.OpenSubKey(path)
                        For Each entry As ValueEntry In key.QueryMultipleValues()
                            If (m_filter And SearchFilters.Value) <> 0 AndAlso m_pattern.IsMatch(entry.Name) Then found = MatchType.Value : Exit For
                            If (m_filter And SearchFilters.Data) <> 0 AndAlso IsDataMatch(entry) Then found = MatchType.Data : Exit For
                        Next
                    End Using
                Catch ex As Exception
                    ' A key that cannot be read is passed over.
                End Try
            End If
            If found < 0 Then Return True
            m_stop = True
            m_lastMatch = path
            m_lastStart = m_startupNode
            m_lastHashKey = m_hashKey
            Raise(MatchedEvent, New RegistryMatchEventArgs(m_startupNode.BaseKey, path, m_startupNode.MachineName, found))
            Return False
        End Function

        ''' <summary>
        ''' Multi-strings are searched string by string, numbers not at all, and every other type as
        ''' text.
        ''' </summary>
        Private Function IsDataMatch(ByVal entry As ValueEntry) As Boolean
            Select Case entry.Type
                Case RegistryValueType.Dword, RegistryValueType.DwordBigEndian, RegistryValueType.Qword
                    Return False
                Case RegistryValueType.MultiString
                    Return Array.Exists(CType(entry.Data, String()), Function(s) m_pattern.IsMatch(s))
                Case RegistryValueType.String, RegistryValueType.ExpandedString
                    Return m_pattern.IsMatch(CStr(entry.Data))
                Case Else
                    Return m_pattern.IsMatch(Encoding.Unicode.GetString(entry.RawValue))
            End Select
        End Function

        Private Sub Raise(ByVal handler As [Delegate], ByVal e As EventArgs)
            ' The worker raises only its last event: from here on a new search may start.
            m_worker = Nothing
            If handler Is Nothing Then Return
            If m_synchronizingObject IsNot Nothing AndAlso m_synchronizingObject.InvokeRequired Then
                m_synchronizingObject.Invoke(handler, New Object() {Me, e})
            Else
                handler.DynamicInvoke(Me, e)
            End If
        End Sub

    End Class

End Namespace
