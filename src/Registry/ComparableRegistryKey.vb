#Region " using namespaces "

Imports RenroNor.Collections

Imports System.Globalization
Imports System.Threading

#End Region

#Region " Namespace specifications "

Namespace RenroNor.Registry

#End Region

    ''' <summary> Imparts information about a specific type of registry key, also provides comparison features. </summary>
    <Serializable()> _
    Public Class ComparableRegistryKey : Inherits MarshalByRefObject : Implements System.IComparable, IEnumerable
#Region " nested classes "

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' nested classes defined in this class.

        <Serializable()> _
        Private Class RegistryPathComparer : Implements IComparer

            ' methods

            Public Overridable Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

                Dim first As ComparableRegistryKey = DirectCast(x, ComparableRegistryKey)
                Dim second As ComparableRegistryKey = DirectCast(y, ComparableRegistryKey)

                ' Keys from different hives never compare equal, and -1 is returned whichever
                ' argument comes first. The result therefore gives equality but no consistent
                ' order across hives. Names compare case-insensitively under the invariant
                ' culture.
                If first.BaseKey = second.BaseKey Then
                    Return String.Compare(first.CurrentName, second.CurrentName, True, CultureInfo.InvariantCulture)
                Else
                    Return -1
                End If
            End Function

        End Class

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' nested classes defined in this class.    

        Private Class RegistryCursor : Implements ICursor

            ' constructor

            Public Sub New(ByVal list As DoubleLinkList, ByVal link As DoubleLink)
                'special validation
                If list Is Nothing Then
                    Throw New ArgumentNullException("list")
                ElseIf link Is Nothing Then
                    Throw New ArgumentNullException("link")
                End If

                m_list = list
                m_link = link
            End Sub

            ' fields

            Private m_link As DoubleLink
            Private m_list As DoubleLinkList

            'methods

            ReadOnly Property Item() As Object Implements ICursor.Item
                Get
                    Return m_link.Value
                End Get
            End Property

            Private Sub InsertAfter(ByVal value As Object) Implements ICursor.InsertAfter
                ValidateInput(value)
                ' New links are created with the cursor's list, which FindPosition sets to the
                ' Keys of the key it was called on.
                m_link.InsertAfter(New DoubleLink(m_list, value))
            End Sub

            Private Sub InsertBefore(ByVal value As Object) Implements ICursor.InsertBefore
                ValidateInput(value)
                m_link.InsertBefore(New DoubleLink(m_list, value))
            End Sub

            ''' <summary>
            ''' This keeps the list holding only ComparableRegistryKey values, which the casts
            ''' elsewhere in the class rely on.
            ''' </summary>
            Friend Sub ValidateInput(ByVal value As Object)
                If Not TypeOf value Is ComparableRegistryKey Then
                    Throw New ArgumentException(String.Format("The specified value is not type of {0}.", GetType(ComparableRegistryKey).FullName))
                End If
            End Sub

            Private Sub Remove() Implements ICursor.Remove
                m_link.Remove()
            End Sub

        End Class

#End Region

#Region " methods "

        ''' <summary> Initializes a new instance of the <see cref="RegistryKey"/> class. </summary>
        Public Sub New()
            ' Every constructor chains here, so m_comparer is always set before Equals or
            ' CompareTo can run.
            m_comparer = New RegistryPathComparer
        End Sub
        ''' <summary> Initializes a new instance of the <see cref="RegistryKey"/> class. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        Protected Sub New(ByVal baseKey As RegistryHive, ByVal subKeyName As String)
            MyClass.New()
            Me.BaseKey = baseKey
            Me.CurrentName = subKeyName
        End Sub
        ''' <summary> Initializes a new instance of the <see cref="RegistryKey"/> class. </summary>
        Protected Sub New(ByVal key As RegistryKey)
            ' The whole subtree below the key is captured at construction time.
            MyClass.New()
            Me.CaptureRegistry(key)
        End Sub

        ''' <summary> Gets the number of nested registry keys that are contained in this registry key. </summary>
        Public ReadOnly Property Count() As Integer
            Get
                ' Only direct children are counted.
                Return Me.Keys.Count
            End Get
        End Property

        Public Sub Clear()
            Me.Keys.Clear()
        End Sub

        ''' <summary> Gets the enumerator to iterate the collection. </summary>
        ''' <returns> The enumerator to iterate the collection. </returns>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Me.Keys.GetEnumerator
        End Function

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' methods overridables

        Public Overridable Sub DetachFirst()
            Me.Keys.RemoveHead()
        End Sub
        Public Overridable Sub DetachLast()
            Me.Keys.RemoveTail()
        End Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' method remove

        ''' <summary> Removes the first occurrence a specific registry key identiefed by its base key and subkey path, from a collection. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <returns> Returns <c>True</c> if the registry key has been successfully removed; otherwise, return <c>False</c>. </returns>
        ''' <remarks> If either the specified base key or subkey path not found, the return value will be <c>False</c>. </remarks>
        Public Overridable Function Remove(ByVal baseKey As RegistryHive, ByVal subKeyName As String) As Boolean
            Return Remove(baseKey, subKeyName, False)
        End Function
        ''' <summary> Removes the first occurrence a specific registry key identiefed by its base key and subkey path, from a collection. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <param name="traverse"> Specifies whether looking for each key from current activate one. </param>
        ''' <returns> Returns <c>True</c> if the registry key has been successfully removed; otherwise, return <c>False</c>. </returns>
        ''' <remarks> If either the specified base key or subkey path not found, the return value will be <c>False</c>. </remarks>
        Public Overridable Function Remove(ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal traverse As Boolean) As Boolean
            Dim other As New ComparableRegistryKey(baseKey, subKeyName)
            Return Remove(Me, other, traverse)
        End Function
        Private Shared Function Remove(ByVal owner As ComparableRegistryKey, ByVal other As ComparableRegistryKey, ByVal traverse As Boolean) As Boolean

            ' Only the first match is removed. Without traverse, only direct children are
            ' searched. With traverse, the search goes into each child's subtree before the next
            ' sibling.
            Dim enumerator As DoubleLinkListEnumerator = DirectCast(owner.GetEnumerator, DoubleLinkListEnumerator)
            Do While enumerator.MoveNext
                Dim child As ComparableRegistryKey = DirectCast(enumerator.Current, ComparableRegistryKey)

                If child.Equals(other) Then
                    enumerator.Remove()
                    Return True
                ElseIf traverse AndAlso Remove(child, other, traverse) Then
                    Return True
                End If
            Loop
            Return False
        End Function

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' method copyto

        ''' <summary> Copies the registry keys contained in this collection to a compatible one-dimensional <see cref="T:System.Array" />, starting at a particular index. </summary>
        ''' <param name="keys"> Specifies the one-dimensional <c>System.Array</c> that is the destination of the elements copied from <c>DoubleLinkList.</c> collection. The array must have zero-based indexing. </param>
        ''' <param name="index"> Specifies the zero-based index in array at which copying begins. </param>
        Public Sub CopyTo(ByVal keys() As ComparableRegistryKey, ByVal index As Integer)
            Me.Keys.CopyTo(keys, index)
        End Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' method contains  

        ''' <summary> Gets or sets a value indicating whether a specific registry key identiefed by its base key and subkey path, exists inside the conatiner. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <returns> Returns <c>True</c> if the conatiner contains the registry key specified by the argument <paramref name="baseKey" /> and <paramref name="subKeyName" /> , otherwise, false. </returns>
        Public Overridable Function Contains(ByVal baseKey As RegistryHive, ByVal subKeyName As String) As Boolean
            ' Contains searches the whole subtree, while Find with two arguments looks only at
            ' direct children.
            Return Not (Me.Find(baseKey, subKeyName, True) Is Nothing)
        End Function

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' method comparableto

        ''' <summary> Compares to the other registry key to this one. </summary>
        ''' <param name="value"> Specifies a registry key to be compared to current one.  </param>
        ''' <returns>  </returns>
        ''' <exception cref="ArgumentException"> If the value is not the same block type, this exception is thrown. </exception>
        Private Function CompareTo(ByVal value As Object) As Integer Implements System.IComparable.CompareTo
            If value Is Nothing Then
                'derived from IComparable: if value is nothing return this
                Return 1
            ElseIf Not TypeOf value Is ComparableRegistryKey Then
                Throw New ArgumentException(String.Format("The object must be type of {0}.", GetType(ComparableRegistryKey).FullName))
            Else
                Return m_comparer.Compare(Me, value)
            End If
        End Function

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' method find

        ''' <summary> Searches for the specified registry key identiefed by its base key and subkey path, starting at the first occurrence and return the key parameters. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <returns> The key parameters if found, otherwise, <c>nothing</c> (null in C#). </returns>
        Public Overridable Function Find(ByVal baseKey As RegistryHive, ByVal subKeyName As String) As ComparableRegistryKey
            Return Find(baseKey, subKeyName, False)
        End Function
        ''' <summary> Searches for the specified registry key identiefed by its base key and subkey path, using specified parameters, starting at the first occurrence and return the key parameters. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <param name="traverse"> Specifies whether looking for each key from current activate one. </param>
        ''' <returns> The key parameters if found, otherwise, <c>nothing</c> (null in C#). </returns>
        Public Overridable Function Find(ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal traverse As Boolean) As ComparableRegistryKey
            Return Find(baseKey, subKeyName, Nothing, traverse)
        End Function
        ''' <summary> Searches for the specified registry key identiefed by its base key and subkey path, using specified comparer, starting at the first occurrence and return the key parameters. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <param name="comparer"> Specifies a reference to a <see cref="System.Collections.IComparer" /> interface, which used for comparison. </param>
        ''' <returns> The key parameters if found, otherwise, <c>nothing</c> (null in C#). </returns>
        Public Overridable Function Find(ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal comparer As IComparer) As ComparableRegistryKey
            Dim observer As New ComparableRegistryKey(baseKey, subKeyName)
            Dim link As DoubleLink = Find(Me, observer, comparer, False)

            If link Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(link.Value, ComparableRegistryKey)
            End If
        End Function
        ''' <summary> Searches for the specified registry key identiefed by its base key and subkey path, using specified comparer and traverse option, starting at the first occurrence and return the key parameters. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <param name="comparer"> Specifies a reference to a <see cref="System.Collections.IComparer" /> interface, which used for comparison. </param>
        ''' <param name="traverse"> Specifies whether looking for each key from current activate one. </param>
        ''' <returns> The key parameters if found, otherwise, <c>nothing</c> (null in C#). </returns>
        Public Overridable Function Find(ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal comparer As IComparer, ByVal traverse As Boolean) As ComparableRegistryKey
            Dim observer As New ComparableRegistryKey(baseKey, subKeyName)
            Dim link As DoubleLink = Find(Me, observer, comparer, traverse)

            If link Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(link.Value, ComparableRegistryKey)
            End If
        End Function
        Private Shared Function Find(ByVal owner As ComparableRegistryKey, ByVal other As ComparableRegistryKey, ByVal comparer As IComparer, ByVal traverse As Boolean) As DoubleLink
            Dim enumerator As IEnumerator = owner.GetEnumerator
            Dim result As DoubleLink = Nothing

            Do While enumerator.MoveNext
                Dim comparable As ComparableRegistryKey = DirectCast(enumerator.Current, ComparableRegistryKey)
                ' A supplied comparer can only add matches: when it does not return zero, the path
                ' comparison through CompareTo is still tried. The search is depth-first, testing
                ' each child and then its subtree before moving to the next sibling.
                If (Not comparer Is Nothing) AndAlso (comparer.Compare(comparable, other) = 0) Then
                    ' The matched link can be returned only because Keys enumerates with a
                    ' DoubleLinkListEnumerator.
                    Return DirectCast(enumerator, DoubleLinkListEnumerator).GetDoubleLink()
                ElseIf DirectCast(comparable, System.IComparable).CompareTo(other) = 0 Then
                    Return DirectCast(enumerator, DoubleLinkListEnumerator).GetDoubleLink()
                ElseIf traverse Then
                    result = Find(comparable, other, comparer, traverse)
                    If Not result Is Nothing Then
                        Return result
                    End If
                End If
            Loop
            Return result
        End Function

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' method findposition

        ''' <summary> Searches for the specified registry key identiefed by its base key and subkey path, and return the cursor position. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <returns> The cursor position it found, otherwise nothing (null in C#). </returns>
        Public Overridable Function FindPosition(ByVal baseKey As RegistryHive, ByVal subKeyName As String) As ICursor
            Return Me.FindPosition(baseKey, subKeyName, Nothing)
        End Function
        ''' <summary> Searches for the specified registry key identiefed by its base key and subkey path, and return the cursor position. </summary>
        ''' <param name="baseKey"> Specifies the root key that contains this specific key. </param>
        ''' <param name="subKeyName"> Specifies the name of this registry key, relative to baseKey. </param>
        ''' <returns> The cursor position it found, otherwise nothing (null in C#). </returns>
        Public Overridable Function FindPosition(ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal comparer As IComparer) As ICursor
            Dim observer As New ComparableRegistryKey(baseKey, subKeyName)
            ' FindPosition always searches the whole subtree.
            Dim link As DoubleLink = Find(Me, observer, comparer, True)

            If link Is Nothing Then
                Return Nothing
            Else
                Return New RegistryCursor(Me.Keys, link)
            End If
        End Function

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' methods gethashcode

        ''' <summary> Determines whether the specified registry keys are equal. </summary>
        ''' <param name="value"> The registry key to compare with the current one. </param>
        ''' <returns> True if the specified object is equal to the current one, otherwise, <c>false</c>. </returns>
        Public Overrides Function Equals(ByVal value As Object) As Boolean
            ' The runtime types must match exactly, so a DeeperChangeCallbackBooster never equals
            ' a plain ComparableRegistryKey with the same path.
            If (value Is Nothing) OrElse (Me.GetType IsNot value.GetType) Then Return False
            Return m_comparer.Compare(Me, value) = 0
        End Function
        ''' <summary> Serves as a hash function for the current registry key, suitable for use in hashing algorithms and data structures like a hash table. </summary>
        ''' <returns> A hash code for the current registry key. </returns>
        Public Overrides Function GetHashCode() As Integer
            ' Taken from the hive and the name, compared as the comparer does.
            Return BaseKey.GetHashCode() Xor StringComparer.InvariantCultureIgnoreCase.GetHashCode(If(CurrentName, String.Empty))
        End Function

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' methods capture

        ''' <summary> Captures the registry in the current directory structure. </summary>
        ''' <param name="baseKey"> Specifies the base key that contains this specific registry key, ex. <c>RegistryBaseKey.LocalMachine</c></param>
        ''' <param name="subKeyName"> Specifies the near registry key path, ex, <b>SOFTWARE\Microssoft\Windows</b> </param>
        Public Sub CaptureRegistry(ByVal baseKey As RegistryHive, ByVal subKeyName As String)
            Me.CaptureRegistry(Nothing, baseKey, subKeyName)
        End Sub
        ''' <summary> Captures the registry in the current directory structure. </summary>
        ''' <param name="baseKey"> Specifies the base key that contains this specific registry key, ex. <c>RegistryBaseKey.LocalMachine</c></param>
        ''' <param name="subKeyName"> Specifies the near registry key path, ex, <b>SOFTWARE\Microssoft\Windows</b> </param>
        Public Sub CaptureRegistry(ByVal machine As String, ByVal baseKey As RegistryHive, ByVal subKeyName As String)

            Dim hiveKey As RegistryKey = Nothing
            Dim subKey As RegistryKey = Nothing

            ' Both Nothing and "." mean this machine; they are turned into its name with a leading
            ' double backslash before the local or remote decision.
            If machine Is Nothing OrElse machine = "." Then
                machine = "\\" & System.Environment.MachineName
            End If

            Try
                If SyntaxValidator.IsRemoteMachine(machine) Then
                    hiveKey = RegistryDatabase.OpenRemoteBaseKey(baseKey, machine)
                Else
                    hiveKey = RegistryDatabase.OpenBaseKey(baseKey)
                End If
                subKey = hiveKey.OpenSubKey(subKeyName, False)  'read only and no throw on open
                Me.CaptureRegistry(subKey)

            Finally
                ' The subkey is closed before the base key it was opened from.
                If subKey IsNot Nothing Then
                    subKey.Close()
                End If
                If hiveKey IsNot Nothing Then
                    hiveKey.Close()
                End If
            End Try
        End Sub
        ''' <summary> Captures the registry in the current directory structure. </summary>
        ''' <param name="key"> Specifies the base registry key into target machine. </param>
        Public Sub CaptureRegistry(ByVal key As RegistryKey)
            If key Is Nothing Then
                Throw New System.ArgumentNullException("key")
            End If

            ' major specification
            Me.BaseKey = RegistryDatabase.HiveKeyNames(key.RootKeyName)
            Me.CurrentName = key.ShortName
            Me.LastWriteTime = key.LastWriteTime
            'minor specifications
            Me.KeyNames = key.QuerySubKeyNames()
            Me.ValueEntries = key.QueryMultipleValues()

            Dim index As Integer

            ' Children are appended in the order QuerySubKeyNames returns them, and the
            ' constructor recurses, so the whole subtree is read now. Keys is not cleared first,
            ' so capturing twice into the same instance appends a second set.
            For index = 0 To Me.KeyNames.Length - 1
                Dim keyName As String = Me.KeyNames(index)
                Dim subKey As RegistryKey = Nothing

                Try
                    subKey = key.OpenSubKey(keyName, False)
                    ' The child is a plain ComparableRegistryKey, so read failures below the
                    ' direct children go to its OnReadException, not to an override in a derived
                    ' class.
                    Dim other As New ComparableRegistryKey(subKey)
                    Keys.InsertTail(New DoubleLink(Keys, other))

                Catch ex As Exception
                    Dim childPath As String = RegistryPathBuilder.Combine(key.ShortName, keyName)
                    Dim other As New ComparableRegistryKey
                    other.MakeEmptyInstance(Me.BaseKey, childPath)
                    Keys.InsertTail(New DoubleLink(Keys, other))

                    Me.OnReadException(New RegistryReadExceptionEventArgs(key.MachineName, _
                        RegistryDatabase.HiveKeyNames(key.RootKeyName), _
                        RegistryPathBuilder.Combine(key.ShortName, keyName), ex))

                Finally
                    If subKey IsNot Nothing Then
                        subKey.Close()
                    End If
                End Try
            Next
        End Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' methods etc

        Friend Overridable Sub MakeEmptyInstance(ByVal baseKey As RegistryHive, ByVal currentName As String)
            'major specification
            Me.BaseKey = baseKey
            Me.CurrentName = currentName
            'minor specifications
            Me.KeyNames = New String() {}
            ' Nothing for a DateTime is DateTime.MinValue. ValueEntries is left as it was; on a
            ' new instance its getter yields an empty collection.
            Me.LastWriteTime = Nothing
        End Sub

        Protected Overridable Sub OnReadException(ByVal e As RegistryReadExceptionEventArgs)
        End Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' methods isequals

        ''' <summary> Evaluates whether the state of this registry changed, on same machine. </summary>
        ''' <param name="callback"> Specifies the callback function used for returning all changed states. </param>
        ''' <param name="state"> Specifies the callback parameter. </param>
        Public Overridable Sub EvaluateIsEquals(ByVal callback As RegistryChangedStateCallback, ByVal state As Object)
            Dim baseKey As RegistryKey = Nothing
            Dim ownKey As RegistryKey = Nothing

            Try
                ' This always opens the hive on the local machine. The machine name used at
                ' capture time is not stored in the snapshot.
                baseKey = RegistryDatabase.OpenBaseKey(Me.BaseKey)

                ' finding missing keys and values of the captured key itself, unless it is gone
                ownKey = baseKey.OpenSubKey(Me.CurrentName, False)
                If ownKey IsNot Nothing Then Me.EvaluateIsEqualNonCapturedRoots(ownKey, callback, state)

                Dim enumerator As IEnumerator = Me.GetEnumerator
                Do While enumerator.MoveNext
                    EvaluateIsEqualNonCapturedChilds(baseKey, DirectCast(enumerator.Current, ComparableRegistryKey), callback, state)
                Loop

            Finally
                If ownKey IsNot Nothing Then ownKey.Close()
                If baseKey IsNot Nothing Then baseKey.Close()
            End Try
        End Sub
        Private Sub EvaluateIsEqualNonCapturedRoots(ByRef baseKey As RegistryKey, ByVal callback As RegistryChangedStateCallback, ByVal state As Object)

            Dim writeTime As DateTime = baseKey.LastWriteTime

            ' An unchanged write time means the root's own values and subkey names are not read at
            ' all.
            If Me.LastWriteTime = writeTime Then
                Exit Sub
            End If

            Dim other As New ComparableRegistryKey
            ' Sharing the child list means CopyResources keeps the existing children when the live
            ' root data is copied back into this snapshot.
            other.Keys = Me.Keys
            other.LastWriteTime = writeTime

            other.ValueEntries = baseKey.QueryMultipleValues
            other.KeyNames = baseKey.QuerySubKeyNames

            Me.CompareExchange(other, callback, state)
        End Sub
        Private Sub EvaluateIsEqualNonCapturedChilds(ByRef baseKey As RegistryKey, ByVal other As ComparableRegistryKey, ByVal callback As RegistryChangedStateCallback, ByVal state As Object)
            Dim subKey As RegistryKey = Nothing

            Try
                ' OpenSubKey is called on the hive key with CurrentName, so CurrentName must hold
                ' the whole path below the hive, not just the last segment.
                subKey = baseKey.OpenSubKey(other.CurrentName, False)
                If other.LastWriteTime <> subKey.LastWriteTime Then
                    other.EvaluateIsEqualNonCapturedRoots(subKey, callback, state)
                End If

                Dim enumerator As IEnumerator = other.GetEnumerator
                Do While enumerator.MoveNext
                    Dim childOther As ComparableRegistryKey = DirectCast(enumerator.Current, ComparableRegistryKey)
                    Dim childThis As ComparableRegistryKey = Nothing
                    Dim childSubKey As RegistryKey = Nothing

                    ' Any exception while checking one child is swallowed and only that child is
                    ' skipped. The remaining children are still checked.
                    Try
                        childSubKey = baseKey.OpenSubKey(childOther.CurrentName, False)
                        ' A changed child is re-captured in full and compared pairwise with the
                        ' snapshot. An unchanged one is searched deeper for changed descendants.
                        If childOther.LastWriteTime <> childSubKey.LastWriteTime Then
                            childThis = New ComparableRegistryKey
                            childThis.CaptureRegistry(childSubKey)
                            childOther.EvaluateIsEqualCapturedChilds(childThis, callback, state)
                        Else
                            childOther.EvaluateIsEqualNonCapturedChilds(baseKey, childOther, callback, state)
                        End If

                    Catch

                    Finally
                        If childSubKey IsNot Nothing Then childSubKey.Close()
                    End Try
                Loop
            Catch

            Finally
                If subKey IsNot Nothing Then subKey.Close()
            End Try
        End Sub
        Private Sub CompareExchange(ByVal other As ComparableRegistryKey, ByVal callback As RegistryChangedStateCallback, ByVal state As Object)
            ' Nothing is compared or copied unless the write times differ. Afterwards
            ' CopyResources makes this snapshot take other's time, names, values and child list.
            If Me.LastWriteTime <> other.LastWriteTime Then
                CompareValues(Me.ValueEntries, other.ValueEntries, other.LastWriteTime, callback, state)
                'looking for modified keys and values
                CompareNames(Me.ValueEntries.AllKeys, other.ValueEntries.AllKeys, other.LastWriteTime, 0, other.ValueEntries, callback, state)
                'looking for missed or removed keys
                CompareNames(Me.KeyNames, other.KeyNames, other.LastWriteTime, -1, Nothing, callback, state)
                CopyResources(Me, other)
            End If
        End Sub
        Private Sub EvaluateIsEqualCapturedChilds(ByVal other As ComparableRegistryKey, ByVal callback As RegistryChangedStateCallback, ByVal state As Object)
            ' The children are taken before CompareExchange replaces them with other's.
            Dim thisKeys As DoubleLinkList = Me.Keys
            CompareExchange(other, callback, state)

            ' Children are paired by name; one that other does not hold has been reported above.
            Dim thisEnum As IEnumerator = thisKeys.GetEnumerator

            Do While thisEnum.MoveNext

                Dim thisKey As ComparableRegistryKey = DirectCast(thisEnum.Current, ComparableRegistryKey)
                Dim otherKey As ComparableRegistryKey = other.Find(thisKey.BaseKey, thisKey.CurrentName)

                If otherKey IsNot Nothing Then thisKey.EvaluateIsEqualCapturedChilds(otherKey, callback, state)
            Loop
        End Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////

        Private Sub CopyResources(ByVal key1 As ComparableRegistryKey, ByVal key2 As ComparableRegistryKey)
            ' After the copy, key1 and key2 share the same Keys list, KeyNames array and
            ' ValueEntries collection, so later changes through either one show in both. Only this
            ' instance's lock is taken.
            WriteLock()
            Try
                key1.LastWriteTime = key2.LastWriteTime
                key1.Keys = key2.Keys
                key1.KeyNames = key2.KeyNames
                key1.ValueEntries = key2.ValueEntries
            Finally
                WriteUnlock()
            End Try
        End Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////

        Private Sub CompareValues(ByVal entries1 As ValueEntryCollection, ByVal entries2 As ValueEntryCollection, _
            ByVal lastWriteTime As DateTime, ByVal callback As RegistryChangedStateCallback, ByVal state As Object)

            If entries1.Equals(entries2) Then
                Exit Sub
            End If

            ' Values are paired by name; added, removed or renamed values are left to
            ' CompareNames. Example: old {A=1, B=2}, new {A=1, B=3} reports ValueChanged for B,
            ' with the old entry first.
            Dim index As Integer

            For index = 0 To entries1.Count - 1
                Dim entry1 As ValueEntry = entries1(index)
                Dim entry2 As ValueEntry = entries2(entry1.Name)

                If entry2 IsNot Nothing Then
                    If Not ArrayHelper.ArraysEqual(entry1.RawValue, entry2.RawValue) Then
                        callback.Invoke(New RegistryDisparity(lastWriteTime, Me.BaseKey, Me.CurrentName, RegistryDisparityState.ValueChanged, entry1, entry2), state)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' A control of 0 compares value names and passes ValueEntry objects as the payload. A
        ''' control of -1 compares subkey names, passes the names as strings and also updates the
        ''' Keys tree.
        ''' </summary>
        Private Sub CompareNames(ByVal names1() As String, ByVal names2() As String, ByVal lastWriteTime As DateTime, ByVal control As Integer, ByVal entries2 As ValueEntryCollection, _
            ByVal callback As RegistryChangedStateCallback, ByVal state As Object)

            ' If either side is Nothing, as with the KeyNames of a key built by the parameterless
            ' constructor, nothing is compared.
            If names1 Is Nothing OrElse names2 Is Nothing OrElse names1.Equals(names2) Then
                Exit Sub
            End If

            ' Both arrays are sorted in place because BinarySearch needs sorted input. For the
            ' subkey call these are the stored KeyNames arrays, so their order changes as a side
            ' effect.
            Array.Sort(names1)
            Array.Sort(names2)

            ' Each call reports only one kind of change, chosen by which list is longer. Example:
            ' old {A, B, C}, new {A, D} reports B and C as departed, and the added D is not
            ' reported in this pass. Equal lengths report renames only.
            If names1.Length > names2.Length Then

                For index As Integer = 0 To names1.Length - 1
                    If Array.BinarySearch(names2, names1(index)) < 0 Then
                        callback.Invoke(New RegistryDisparity(lastWriteTime, Me.BaseKey, Me.CurrentName, _
                            If(control = 0, RegistryDisparityState.NameDeparted, RegistryDisparityState.ValueDeparted), If(control <> 0, CObj(names1(index)), Me.ValueEntries(names1(index))), Nothing), state)
                        ' A removed subkey is compared against an empty key with the same path, so
                        ' every value and subkey under it is reported as departed, recursively.
                        ' Afterwards the child leaves Keys.
                        If control = -1 Then
                            Dim names As DoubleLinkListEnumerator = Me.Keys.GetEnumerator
                            Dim departedName As String = RegistryPathBuilder.Combine(Me.CurrentName, names1(index))
                            Dim currentKey As ComparableRegistryKey = Nothing
                            Do While names.MoveNext
                                currentKey = DirectCast(names.Current, ComparableRegistryKey)
                                If currentKey.CurrentName = departedName Then
                                    Exit Do
                                End If
                                currentKey = Nothing
                            Loop
                            If Not currentKey Is Nothing Then
                                Dim memento As ComparableRegistryKey = DeeperChangeCallbackBooster.InitializeFrom(currentKey)
                                currentKey.EvaluateIsEqualCapturedChilds(memento, callback, state)
                                names.Remove()
                            End If
                        End If
                    End If
                Next

            ElseIf names1.Length < names2.Length Then

                For index As Integer = 0 To names2.Length - 1
                    If Array.BinarySearch(names1, names2(index)) < 0 Then
                        callback.Invoke(New RegistryDisparity(lastWriteTime, Me.BaseKey, Me.CurrentName, _
                            If(control = 0, RegistryDisparityState.NewName, RegistryDisparityState.NewValue), Nothing, If(control <> 0, CObj(names2(index)), entries2(names2(index)))), state)
                        ' An added subkey is captured from the local hive and appended to Keys. An
                        ' empty key is then compared against it, so every value and subkey inside
                        ' is reported as new.
                        If control = -1 Then
                            Dim subKey As RegistryKey = Nothing
                            Dim childPath As String = RegistryPathBuilder.Combine(Me.CurrentName, names2(index))
                            ' Locks are per instance, so this read lock does not block the write
                            ' lock that CopyResources takes on the memento during the comparison.
                            ReadLock()
                            Try
                                subKey = RegistryDatabase.OpenBaseKey(Me.BaseKey).OpenSubKey(childPath, False)
                                Dim other As New ComparableRegistryKey
                                other.CaptureRegistry(subKey)
                                Keys.InsertTail(New DoubleLink(Keys, other))
                                'callback booster
                                Dim memento As ComparableRegistryKey = DeeperChangeCallbackBooster.InitializeFrom(other)
                                memento.EvaluateIsEqualCapturedChilds(other, callback, state)

                            Catch
                                Dim other As New ComparableRegistryKey(Me.BaseKey, childPath)
                                Keys.InsertTail(New DoubleLink(Keys, other))
                            Finally
                                ReadUnlock()
                                If subKey IsNot Nothing Then subKey.Close()
                            End Try
                        End If
                    End If
                Next
            Else
                Dim searchIndex As Integer
                Dim index2 As Integer

                For index As Integer = 0 To names2.Length - 1
                    index2 = 0

                    searchIndex = Array.BinarySearch(names1, names2(index))

                    ' if we dont find the key name in the arrayed names previously created both array names must illustrate keys that differ 
                    If searchIndex < 0 Then

                        ' A new name that is missing from the old list is paired with an old name
                        ' and reported as a rename. Example: old {A, B}, new {A, C}: C is missing,
                        ' B sits at the same index and does not occur in the new list, so the
                        ' pairing falls back to position and B is reported renamed to C. With
                        ' equal counts, a removal plus an addition is reported as a rename.
                        If names1(index) <> names2(index) Then
                            Dim position As Integer = Array.IndexOf(names2, names1(index))

                            If position >= 0 Then
                                index2 = position

                            ElseIf position = -1 Then
                                index2 = index
                            Else
                                index2 = Not searchIndex

                                If index2 = names1.Length Then
                                    index2 -= 1
                                End If
                            End If
                        End If

                        callback.Invoke(New RegistryDisparity(lastWriteTime, Me.BaseKey, Me.CurrentName, If(control = 0, RegistryDisparityState.NameRenamed, RegistryDisparityState.ValueRenamed), names1(index2), names2(index)), state)
                        ' A renamed subkey's child is replaced by a capture under its new name.
                        If control = -1 Then
                            Me.Remove(Me.BaseKey, RegistryPathBuilder.Combine(Me.CurrentName, names1(index2)))
                            Using hive As RegistryKey = RegistryDatabase.OpenBaseKey(Me.BaseKey), subKey As RegistryKey = hive.OpenSubKey(RegistryPathBuilder.Combine(Me.CurrentName, names2(index)), False)
                                Keys.InsertTail(New DoubleLink(Keys, New ComparableRegistryKey(subKey)))
                            End Using
                        End If
                    End If
                Next
            End If
        End Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////

        ' method ReadLock
        ' enter read lock, no timeout is specified
        Private Sub ReadLock()
            m_lock.AcquireReaderLock(-1)
        End Sub

        ' method ReadUnlock
        ' release read lock
        Private Sub ReadUnlock()
            m_lock.ReleaseReaderLock()
        End Sub

        ' method WriteLock
        ' enter write lock, no timeout is specified
        Private Sub WriteLock()
            m_lock.AcquireWriterLock(-1)
        End Sub

        ' method WriteUnlock
        ' release write lock
        Private Sub WriteUnlock()
            m_lock.ReleaseWriterLock()
        End Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////
        ' methods toString

        Public Overrides Function ToString() As String
            Return RegistryPathBuilder.CreatePath(m_baseKey, m_currentName)
        End Function

#End Region

#Region " fields "

        ''' <summary> Specifies the registry hieararchy paths used to navigate to this key. </summary>
        Private m_keyNames() As String
        ''' <summary> Specifies the root key that contains this specific key. </summary>
        Private m_baseKey As RegistryHive
        ''' <summary> Specifies the name of this registry key, relative to baseKey. </summary>
        Private m_currentName As String
        ''' <summary> Specifies the registry last write time. </summary>
        Private m_lastWriteTime As DateTime
        ''' <summary> Specifies a recovered value collection which summarizes content. </summary>
        Private m_valueEntries As ValueEntryCollection
        ''' <summary> Specifies a key collection. </summary>
        Private m_keys As DoubleLinkList

        ''' <summary> Specifies an <see cref="IComparer"/> object, used for compare internally inside collection. </summary>
        Private m_comparer As RegistryPathComparer
        ''' <summary> Specifies each type of registry access lock. </summary>
        Private ReadOnly m_lock As New ReaderWriterLock

        '////////////////////////////////////////////////////////////////////////////////////////////////////

        Private Class DeeperChangeCallbackBooster : Inherits ComparableRegistryKey

            ' constructors

            Private Sub New()
                MyBase.New()
            End Sub

            ' methods

            Public Shared Function InitializeFrom(ByVal obverse As ComparableRegistryKey) As ComparableRegistryKey
                ' The result has the same hive and path but no values or subkey names. Being a
                ' different type, it never equals the key it was made from. It serves as the empty
                ' side of a comparison, so a whole subtree is reported as added or removed.
                Dim other As New ComparableRegistryKey.DeeperChangeCallbackBooster
                other.MakeEmptyInstance(obverse.BaseKey, obverse.CurrentName)
                Return other
            End Function

        End Class

#End Region

#Region " properties "

        Protected Friend Property BaseKey() As RegistryHive
            Get
                Return m_baseKey
            End Get
            Set(ByVal Value As RegistryHive)
                m_baseKey = Value
            End Set
        End Property

        Protected Friend Property CurrentName() As String
            Get
                Return m_currentName
            End Get
            Set(ByVal Value As String)
                m_currentName = Value
            End Set
        End Property

        Protected Friend Property KeyNames() As String()
            Get
                Return m_keyNames
            End Get
            Set(ByVal Value As String())
                m_keyNames = Value
            End Set
        End Property

        Protected Friend Property ValueEntries() As ValueEntryCollection
            Get
                ' The collection is created on first read, so this getter never returns Nothing.
                If m_valueEntries Is Nothing Then
                    m_valueEntries = New ValueEntryCollection
                End If
                Return m_valueEntries
            End Get
            Set(ByVal Value As ValueEntryCollection)
                m_valueEntries = Value
            End Set
        End Property

        Friend Property Keys() As DoubleLinkList
            Get
                ' The list is created on first read, so this getter never returns Nothing.
                If m_keys Is Nothing Then
                    m_keys = New DoubleLinkList
                End If
                Return m_keys
            End Get
            Set(ByVal Value As DoubleLinkList)
                m_keys = Value
            End Set
        End Property

        Protected Friend Property LastWriteTime() As DateTime
            Get
                Return m_lastWriteTime
            End Get
            Set(ByVal Value As DateTime)
                m_lastWriteTime = Value
            End Set
        End Property

#End Region

    End Class

End Namespace
