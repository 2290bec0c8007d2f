' Copies a registry key and its whole subtree into memory, then plays that copy back into the
' registry, into a byte array, or out through an ISequenceWriter. CaptureRegistry reads values and
' subkey names and recurses into one child object per subkey, of the parent's runtime type.
' WriteToRegistry walks the same tree the other way, and ToArray and Merge pack and unpack it in a
' length-prefixed big-endian layout. Captured children receive their parent's EventHandlerList, so
' handlers attached to the root are raised for nested keys, with the nested key as sender.
' Failures on single keys or values are reported through events, and the walk continues.
Imports System.Runtime.CompilerServices
Imports RenroNor.Net

Namespace RenroNor.Registry
    <Serializable()> Partial Public Class SerializableRegistryKey
        Inherits MarshalByRefObject
        Implements IEnumerable

#Region "Private Classes"

        ''' <summary>
        ''' Wraps the child key array that GetEnumerator passes in, so For Each over a key visits
        ''' its direct children only, not its values.
        ''' </summary>
        <Serializable()> Private Class SerializableRegistryKeyEnumerator
            Implements IEnumerator, ICloneable

            Private m_baseEnumerator As IEnumerator
            Private m_items As IEnumerable

            Public Sub New(ByVal array As Array)
                m_items = array
                m_baseEnumerator = m_items.GetEnumerator
            End Sub

            Public Function Clone() As Object Implements System.ICloneable.Clone
                Return CType(m_baseEnumerator, ICloneable).Clone()
            End Function

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                Return m_baseEnumerator.MoveNext
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                m_baseEnumerator.Reset()
            End Sub

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return m_baseEnumerator.Current
                End Get
            End Property

        End Class

#End Region

#Region "Delegates and Events"

        ''' <summary>
        ''' Handlers live in the EventHandlerList behind Events, keyed by the shared objects below.
        ''' Synchronized locks the instance while a handler is added or removed. Keys captured in
        ''' one tree share one list, so a handler added through any of them applies to all.
        ''' </summary>
        Public Custom Event Processing As RegistrySerializationProcessEventHandler
            <MethodImpl(MethodImplOptions.Synchronized)> AddHandler(ByVal value As RegistrySerializationProcessEventHandler)
                Events.AddHandler(m_processingEventKey, value)
            End AddHandler
            <MethodImpl(MethodImplOptions.Synchronized)> RemoveHandler(ByVal value As RegistrySerializationProcessEventHandler)
                Events.RemoveHandler(m_processingEventKey, value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As RegistrySerializationProcessingEventArgs)
                ' Passes on whatever sender it is given. OnProcessing looks the handler up the
                ' same way but always sends Me.
                Dim handler As RegistrySerializationProcessEventHandler = TryCast(Events.Item(m_processingEventKey), RegistrySerializationProcessEventHandler)

                If Not handler Is Nothing Then
                    handler.Invoke(sender, e)
                End If
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Raised from WriteToRegistry for each value or subkey that fails to write.
        ''' </summary>
        Public Custom Event WriteException As RegistryWriteExceptionEventHandler
            <MethodImpl(MethodImplOptions.Synchronized)> AddHandler(ByVal value As RegistryWriteExceptionEventHandler)
                Events.AddHandler(m_writeExceptionEventKey, value)
            End AddHandler
            <MethodImpl(MethodImplOptions.Synchronized)> RemoveHandler(ByVal value As RegistryWriteExceptionEventHandler)
                Events.RemoveHandler(m_writeExceptionEventKey, value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As RegistryWriteExceptionEventArgs)
                Dim handler As RegistryWriteExceptionEventHandler = TryCast(Events.Item(m_writeExceptionEventKey), RegistryWriteExceptionEventHandler)

                If Not handler Is Nothing Then
                    handler.Invoke(sender, e)
                End If
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Raised from CaptureRegistry when a key's values or one of its subkeys cannot be read.
        ''' </summary>
        Public Custom Event ReadException As RegistryReadExceptionEventHandler
            <MethodImpl(MethodImplOptions.Synchronized)> AddHandler(ByVal value As RegistryReadExceptionEventHandler)
                Events.AddHandler(m_readExceptionEventKey, value)
            End AddHandler
            <MethodImpl(MethodImplOptions.Synchronized)> RemoveHandler(ByVal value As RegistryReadExceptionEventHandler)
                Events.RemoveHandler(m_readExceptionEventKey, value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As RegistryReadExceptionEventArgs)
                Dim handler As RegistryReadExceptionEventHandler = TryCast(Events.Item(m_readExceptionEventKey), RegistryReadExceptionEventHandler)

                If Not handler Is Nothing Then
                    handler.Invoke(sender, e)
                End If
            End RaiseEvent
        End Event


        ''' <summary>
        ''' Shared, so every instance looks handlers up under the same keys; this is what lets a
        ''' child find handlers its parent added.
        ''' </summary>
        Private Shared ReadOnly m_writeExceptionEventKey As New Object
        Private Shared ReadOnly m_readExceptionEventKey As New Object
        Private Shared ReadOnly m_processingEventKey As New Object

#End Region

#Region "Fields"

        ''' <summary>
        ''' m_keyNames(i) and m_keys(i) describe the same subkey. WriteToRegistry relies on both
        ''' arrays having the same length and order.
        ''' </summary>
        Private m_baseKey As RegistryHive
        Private m_keyNames() As String
        Private m_keys() As SerializableRegistryKey
        Private m_values As ValueEntryCollection
        ''' <summary>
        ''' The form of this name comes from NormalizeName: a full path in this class, and a short
        ''' or root name in the XML subclass.
        ''' </summary>
        Private m_currentName As String
        Private m_machineName As String

        ''' <summary>
        ''' Not serialized, so a deserialized key starts without handlers, and the Events getter
        ''' then creates a fresh list.
        ''' </summary>
        <NonSerialized()> Private m_events As System.ComponentModel.EventHandlerList

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' CreateInstance with a non-empty argument list uses non-public instance binding flags,
        ''' which can select this protected constructor.
        ''' </summary>
        Protected Sub New(ByVal key As RegistryKey)
            CaptureRegistry(key)
        End Sub

#End Region

#Region "Capture to memory"

        Public Sub CaptureRegistry(ByVal baseKey As RegistryHive, ByVal subKeyName As String)
            CaptureRegistry(Nothing, baseKey, subKeyName)
        End Sub

        ''' <summary>
        ''' Nothing or "." means the local machine, named as "\\" plus Environment.MachineName. Any
        ''' other name gets a "\\" prefix when SyntaxValidator.CheckMachineName returns False for
        ''' it.
        ''' </summary>
        Public Sub CaptureRegistry(ByVal machine As String, ByVal baseKey As RegistryHive, ByVal subKeyName As String)
            Dim actualParent As RegistryKey = Nothing
            Dim key As RegistryKey = Nothing

            If machine Is Nothing OrElse machine = "." Then
                machine = "\\" + System.Environment.MachineName
            Else
                If Not SyntaxValidator.CheckMachineName(machine) Then
                    machine = "\\" + machine
                End If
            End If

            ' Opens the subkey without write access. Both handles are closed in Finally, even when
            ' the capture throws.
            Try
                actualParent = RegistryDatabase.OpenRemoteBaseKey(baseKey, machine)
                key = actualParent.OpenSubKey(subKeyName, False)

                CaptureRegistry(key)
            Finally
                If Not key Is Nothing Then key.Close()
                If Not actualParent Is Nothing Then actualParent.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Fills this instance from an open key and recurses depth-first through its subkeys.
        ''' Processing (Outbound) is raised before anything is read. If reading the values fails,
        ''' ReadException is raised and Values keeps its old content, which is Nothing on a new
        ''' instance. If opening or capturing a subkey fails, ReadException carries the combined
        ''' path and an empty placeholder fills that slot.
        ''' </summary>
        Public Sub CaptureRegistry(ByVal key As RegistryKey)
            'Sanitize arguments
            If key Is Nothing Then Throw New ArgumentNullException("key")

            'Capture machine name
            m_machineName = key.MachineName

            'Capture base key and path
            m_baseKey = RegistryDatabase.HiveKeyNames(key.RootKeyName)
            ' Goes through the overridable NormalizeName, so a subclass decides the name's form;
            ' the XML subclass also records IsRooted at this point.
            m_currentName = NormalizeName(key)

            'Save all the values in the current key
            OnProcessing(New RegistrySerializationProcessingEventArgs(m_baseKey, key.ShortName, key.MachineName, RegistrySerializationDirection.Outbound))

            Try
                m_values = key.QueryMultipleValues
            Catch ex As System.Exception
                OnReadException(New RegistryReadExceptionEventArgs(key.MachineName, RegistryDatabase.HiveKeyNames(key.RootKeyName), key.ShortName, ex))
            End Try

            m_keyNames = key.QuerySubKeyNames()

            ' Nothing is treated as no subkeys, giving zero-length arrays, so the loop and the
            ' writers need no further check.
            If m_keyNames Is Nothing Then
                m_keyNames = New String(-1) {}
            End If

            ' New X(n - 1) gives n slots, and -1 gives none, which keeps each slot aligned with
            ' m_keyNames.
            m_keys = New SerializableRegistryKey(m_keyNames.Length - 1) {}

            Dim i As Integer

            For i = 0 To m_keyNames.Length - 1

                Try
                    Using subKey As RegistryKey = key.OpenSubKey(m_keyNames(i), False)
                        ' The child is built as Me.GetType, so an XML tree stays XML all the way
                        ' down. The event list is shared before the capture starts, so the child's
                        ' own events reach the root's handlers.
                        m_keys(i) = CreateInstance(Nothing)
                        m_keys(i).PropagateEventHandlerList(Events)
                        m_keys(i).CaptureRegistry(subKey)
                    End Using
                Catch ex As System.Exception
                    ' The placeholder keeps slot i filled, so both arrays stay aligned. It has no
                    ' values or children and is not given the shared event list.
                    m_keys(i) = CreateInstance(Nothing)
                    m_keys(i).MakeEmptyInstance(BaseKey, MachineName, RegistryPathBuilder.Combine(NormalizeName(key), m_keyNames(i)))
                    OnReadException(New RegistryReadExceptionEventArgs(key.MachineName, RegistryDatabase.HiveKeyNames(key.RootKeyName), RegistryPathBuilder.Combine(key.ShortName, m_keyNames(i)), ex))
                End Try

            Next

        End Sub

        Private Sub MakeEmptyInstance(ByVal baseKey As RegistryHive, ByVal machineName As String, ByVal currentName As String)
            m_baseKey = baseKey
            m_machineName = machineName
            m_currentName = currentName
            m_keys = New SerializableRegistryKey(-1) {}
            m_keyNames = New String(-1) {}
            m_values = New ValueEntryCollection
        End Sub

        ''' <summary>
        ''' Replaces this key's own list with the parent's, so later lookups under the shared keys
        ''' find the parent's handlers.
        ''' </summary>
        Protected Sub PropagateEventHandlerList(ByVal list As System.ComponentModel.EventHandlerList)
            m_events = list
        End Sub

        ''' <summary>
        ''' An empty or Nothing argument list uses BindingFlags.CreateInstance, which selects a
        ''' parameterless constructor; any arguments switch the flags to non-public instance
        ''' constructors. Either way the object has Me's runtime type, so subclasses get children of
        ''' their own type without overriding this.
        ''' </summary>
        Protected Overridable Overloads Function CreateInstance(ByVal args() As Object) As SerializableRegistryKey
            Dim flags As System.Reflection.BindingFlags
            If args Is Nothing OrElse args.Length = 0 Then
                flags = System.Reflection.BindingFlags.CreateInstance
            Else
                flags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic
            End If
            Return CreateInstance(flags, Nothing, args, Nothing)
        End Function

        Protected Overridable Overloads Function CreateInstance(ByVal flags As System.Reflection.BindingFlags, ByVal binder As System.Reflection.Binder, ByVal args() As Object, ByVal culture As System.Globalization.CultureInfo) As SerializableRegistryKey
            Return CType(System.Activator.CreateInstance(Me.GetType, flags, binder, args, culture), SerializableRegistryKey)
        End Function

#End Region

#Region "Merging"

        ''' <summary>
        ''' ReadFromBuffer assigns new arrays and a new value collection to every field it reads.
        ''' After the call this key therefore holds copies of other's machine, hive, name, values
        ''' and children in place of its own, and the children are rebuilt with this key's type and
        ''' event list.
        ''' </summary>
        Public Sub Merge(ByVal other As SerializableRegistryKey)
            Dim buffer As BigEndianReader
            Dim length As Long

            'Sanitize arguments
            If other Is Nothing Then Throw New ArgumentNullException("other")

            'Since it's a new copy, we need to buffer the data stored in the previous one.
            buffer = New BigEndianReader(New System.IO.MemoryStream(other.ToArray))

            'Read the length of the file
            length = buffer.ReadInt64


            'Read all entries from the buffer
            ReadFromBuffer(Me, buffer, length)
        End Sub

        ''' <summary>
        ''' In this class the stored name is the full path the key reports.
        ''' </summary>
        Protected Overridable Function NormalizeName(ByVal key As RegistryKey) As String
            Return key.FullName
        End Function

#End Region

#Region "Serialization"

        ''' <summary>
        ''' Layout: an Int64 total length, then the tree written depth-first by WriteToBuffer. For
        ''' example, a tree taking 120 bytes is written after 8 skipped bytes, and the final stream
        ''' length, 128, is then written at offset 0. Merge reads this header, and ReadFromBuffer
        ''' stops once its offset reaches it.
        ''' </summary>
        Public Overloads Function ToArray() As Byte()
            Dim buffer As BigEndianWriter

            ' 4096 is only the starting capacity; the stream grows as needed. The encoding is the
            ' one BigEndianReader reads with in Merge.
            buffer = New BigEndianWriter(New System.IO.MemoryStream(4096), New System.Text.UTF8Encoding)

            'Reserve 8 bytes at the beginning because we are going to store here
            'the length of the buffer.
            buffer.Seek(8, System.IO.SeekOrigin.Begin)

            'Write the current key from memory
            WriteToBuffer(Me, buffer)

            'Write in the 8 reserved bytes, the length of the buffer
            buffer.Seek(0, System.IO.SeekOrigin.Begin)
            buffer.Write(buffer.BaseStream.Length)

            Return CType(buffer.BaseStream, System.IO.MemoryStream).ToArray
        End Function

        ''' <summary>
        ''' Per key, in order: machine, hive as Int32, current name, the subkey-name count and
        ''' names, the value count with each value's name, raw byte length, raw bytes and type as
        ''' Int32, and finally the child count followed by each child written the same way. A
        ''' Nothing array or collection is written as count 0, so it reads back as empty rather than
        ''' Nothing. ReadFromBuffer must read in exactly this order.
        ''' </summary>
        Private Overloads Shared Sub WriteToBuffer(ByVal key As SerializableRegistryKey, ByRef writer As BigEndianWriter)
            writer.Write(key.MachineName)
            writer.Write(CInt(key.BaseKey))
            writer.Write(key.CurrentName)
            writer.Write(If(key.KeyNames IsNot Nothing, key.KeyNames.Length, 0))

            If key.KeyNames IsNot Nothing Then
                For i As Integer = 0 To key.KeyNames.Length - 1
                    writer.Write(key.KeyNames(i))
                Next
            End If

            writer.Write(If(key.Values IsNot Nothing, key.Values.Count, 0))

            If key.Values IsNot Nothing Then
                For i As Integer = 0 To key.Values.Count - 1
                    writer.Write(key.Values(i).Name)
                    writer.Write(key.Values(i).RawValue.Length)
                    writer.Write(key.Values(i).RawValue)
                    writer.Write(CInt(key.Values(i).Type))
                Next
            End If

            writer.Write(If(key.Keys IsNot Nothing, key.Keys.Length, 0))

            If key.Keys IsNot Nothing Then
                For i As Integer = 0 To key.Keys.Length - 1
                    WriteToBuffer(key.Keys(i), writer)
                Next i
            End If
        End Sub

        ''' <summary>
        ''' Checks the length only at the start of a key, so reading stops when the buffer is used
        ''' up between keys. A key that starts before the end is read in full, and so are its
        ''' children.
        ''' </summary>
        Private Overloads Shared Sub ReadFromBuffer(ByVal key As SerializableRegistryKey, ByRef reader As BigEndianReader, ByRef length As Long)
            Dim count As Integer
            Dim data() As Byte

            If reader.Offset >= length Then Exit Sub

            key.MachineName = reader.ReadString
            key.BaseKey = CType(reader.ReadInt32, RegistryHive)
            key.CurrentName = reader.ReadString

            count = reader.ReadInt32
            key.KeyNames = New String(count - 1) {}

            For i As Integer = 0 To count - 1
                key.KeyNames(i) = reader.ReadString()
            Next

            count = reader.ReadInt32
            key.Values = New ValueEntryCollection(count)

            For i As Integer = 0 To count - 1
                Dim name As String = reader.ReadString
                Dim valueLength As Integer = reader.ReadInt32
                data = reader.ReadBytes(valueLength)
                Dim valueType As RegistryValueType = CType(reader.ReadInt32, RegistryValueType)
                key.Values.Add(New ValueEntry(name, data, valueType))
            Next

            count = reader.ReadInt32
            ' Children are created of the parent's type, as captured ones are.
            key.Keys = New SerializableRegistryKey(count - 1) {}

            For i As Integer = 0 To count - 1
                key.Keys(i) = key.CreateInstance(Nothing)
                key.Keys(i).PropagateEventHandlerList(key.Events)
                ReadFromBuffer(key.Keys(i), reader, length)
            Next

        End Sub

#End Region

#Region "Writing to registry"

        Public Overridable Sub WriteToRegistry(ByVal baseKey As RegistryHive, ByVal subKeyName As String)
            WriteToRegistry(Nothing, baseKey, subKeyName)
        End Sub

        ''' <summary>
        ''' Only Nothing and "." are rewritten here; other names go to OpenRemoteBaseKey as given.
        ''' The target comes from CreateSubKey, is filled by the overload below, and both handles
        ''' are closed in Finally.
        ''' </summary>
        Public Overridable Sub WriteToRegistry(ByVal machine As String, ByVal baseKey As RegistryHive, ByVal subKeyName As String)
            Dim actualParent As RegistryKey = Nothing
            Dim key As RegistryKey = Nothing

            If machine Is Nothing OrElse machine = "." Then
                machine = "\\" + System.Environment.MachineName
            End If

            Try
                actualParent = RegistryDatabase.OpenRemoteBaseKey(baseKey, machine)
                key = actualParent.CreateSubKey(subKeyName)

                WriteToRegistry(key)
            Finally
                If Not key Is Nothing Then key.Close()
                If Not actualParent Is Nothing Then actualParent.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Raises Processing (Inbound), writes each value with its stored type, then creates each
        ''' subkey and recurses. A failing value or subkey raises WriteException and the loop moves
        ''' on, and items already written stay written. If Values or Keys is Nothing, that part is
        ''' skipped.
        ''' </summary>
        Public Overridable Sub WriteToRegistry(ByVal key As RegistryKey)
            If key Is Nothing Then Throw New ArgumentNullException("key")
            OnProcessing(New RegistrySerializationProcessingEventArgs(BaseKey, key.ShortName, key.MachineName, RegistrySerializationDirection.Inbound))

            If Values IsNot Nothing Then
                For i As Integer = 0 To Values.Count - 1
                    Try
                        key.SetValue(Values(i).Name, Values(i).Data, Values(i).Type)
                    Catch ex As System.Exception
                        OnWriteException(New RegistryWriteExceptionEventArgs(key.MachineName, RegistryDatabase.HiveKeyNames(key.RootKeyName), key.ShortName, ex))
                    End Try
                Next
            End If

            If Keys IsNot Nothing Then
                For i As Integer = 0 To Keys.Length - 1
                    Try
                        ' Pairs Keys(i) with m_keyNames(i), which holds only while both arrays
                        ' match in length and order, as CaptureRegistry and ReadFromBuffer build
                        ' them.
                        Using subKey As RegistryKey = key.CreateSubKey(m_keyNames(i))
                            Keys(i).WriteToRegistry(subKey)
                        End Using
                    Catch ex As System.Exception
                        OnWriteException(New RegistryWriteExceptionEventArgs(key.MachineName, RegistryDatabase.HiveKeyNames(key.RootKeyName), RegistryPathBuilder.Combine(key.ShortName, m_keyNames(i)), ex))
                    End Try
                Next
            End If

        End Sub

#End Region

#Region "Events"

        Protected Overridable Sub OnCompleted(ByVal e As EventArgs)
        End Sub

        ''' <summary>
        ''' Looks the delegate up in the shared list at raise time and sends Me, so a root handler
        ''' sees the nested key as sender.
        ''' </summary>
        Protected Overridable Sub OnProcessing(ByVal e As RegistrySerializationProcessingEventArgs)
            Dim handler As RegistrySerializationProcessEventHandler = TryCast(Events.Item(m_processingEventKey), RegistrySerializationProcessEventHandler)

            If Not handler Is Nothing Then
                handler.Invoke(Me, e)
            End If
        End Sub

        Protected Overridable Sub OnWriteException(ByVal e As RegistryWriteExceptionEventArgs)
            Dim handler As RegistryWriteExceptionEventHandler = TryCast(Events.Item(m_writeExceptionEventKey), RegistryWriteExceptionEventHandler)

            If Not handler Is Nothing Then
                handler.Invoke(Me, e)
            End If
        End Sub

        Protected Overridable Sub OnReadException(ByVal e As RegistryReadExceptionEventArgs)
            Dim handler As RegistryReadExceptionEventHandler = TryCast(Events.Item(m_readExceptionEventKey), RegistryReadExceptionEventHandler)

            If Not handler Is Nothing Then
                handler.Invoke(Me, e)
            End If
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Created on first use. This also covers deserialized instances, where m_events is
        ''' Nothing. Children receive this same object through PropagateEventHandlerList.
        ''' </summary>
        Protected ReadOnly Property Events() As System.ComponentModel.EventHandlerList
            Get
                If m_events Is Nothing Then
                    m_events = New System.ComponentModel.EventHandlerList
                End If

                Return m_events
            End Get
        End Property

        ''' <summary>
        ''' These protected properties let the Shared WriteToBuffer and ReadFromBuffer read and set
        ''' any instance's fields.
        ''' </summary>
        Protected Property MachineName() As String
            Get
                Return m_machineName
            End Get
            Set(ByVal value As String)
                m_machineName = value
            End Set
        End Property

        Protected Property BaseKey() As RegistryHive
            Get
                Return m_baseKey
            End Get
            Set(ByVal value As RegistryHive)
                m_baseKey = value
            End Set
        End Property


        Protected Property CurrentName() As String
            Get
                Return m_currentName
            End Get
            Set(ByVal value As String)
                m_currentName = value
            End Set
        End Property

        Protected Property KeyNames() As String()
            Get
                Return m_keyNames
            End Get
            Set(ByVal value() As String)
                m_keyNames = value
            End Set
        End Property

        Protected Property Keys() As SerializableRegistryKey()
            Get
                Return m_keys
            End Get
            Set(ByVal value() As SerializableRegistryKey)
                m_keys = value
            End Set
        End Property

        Protected Property Values() As ValueEntryCollection
            Get
                Return m_values
            End Get
            Set(ByVal value As ValueEntryCollection)
                m_values = value
            End Set
        End Property

#End Region

#Region "Overrided methods"

        Public Overrides Function ToString() As String
            Return m_currentName
        End Function

#End Region


        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New SerializableRegistryKeyEnumerator(Keys)
        End Function
    End Class

#Region "Binary Serialization"

    <Serializable()> Public Class BinarySerializableRegistryKey
        Inherits SerializableRegistryKey

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal key As RegistryKey)
            MyBase.New(key)
        End Sub

#Region "Writing to Sequence"

        ''' <summary>
        ''' Each key writes a newline, then "[CurrentName]", then a newline, followed by each value
        ''' through writer.Write(name, entry), each value ending with its own newline. Children then
        ''' follow their parent. For example, a key named A\B with two values gives a blank line,
        ''' "[A\B]", and two value lines. The Processing event here passes Nothing as the machine
        ''' name.
        ''' </summary>
        Public Overrides Sub WriteOutRegistry(ByVal writer As ISequenceWriter)
            'Trigger processing events
            OnProcessing(New RegistrySerializationProcessingEventArgs(BaseKey, CurrentName, Nothing, RegistrySerializationDirection.Inbound))

            'Write the key declaration.
            writer.Write(System.Environment.NewLine)
            writer.Write(String.Format("[{0}]", CurrentName))

            'Write values if any.
            If Values IsNot Nothing Then
                writer.Write(System.Environment.NewLine)

                For i As Integer = 0 To Values.Count - 1
                    writer.Write(Values(i).Name, Values(i))
                    writer.Write(System.Environment.NewLine)
                Next i
            Else
                writer.Write(System.Environment.NewLine)
            End If

            'Write keys if any.
            If Keys IsNot Nothing Then
                For i As Integer = 0 To Keys.Length - 1
                    Keys(i).WriteOutRegistry(writer)
                Next i
            End If
        End Sub

#End Region

    End Class

    <Serializable()> Public Class XmlSerializableRegistryKey
        Inherits SerializableRegistryKey

        ''' <summary>
        ''' True when the captured key was a root key. It is set during capture by NormalizeName and
        ''' is not part of the ToArray layout, so a key filled by Merge keeps False.
        ''' </summary>
        Private m_rooted As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal key As RegistryKey)
            MyBase.New(key)
        End Sub

        Friend Property IsRooted() As Boolean
            Get
                Return m_rooted
            End Get
            Set(ByVal value As Boolean)
                m_rooted = value
            End Set
        End Property

        ''' <summary>
        ''' Root keys take their root key name and mark the instance as rooted. Other keys take the
        ''' short name, since the element nesting carries the path.
        ''' </summary>
        Protected Overrides Function NormalizeName(ByVal key As RegistryKey) As String
            If key.IsRootKey Then
                IsRooted = True
                Return key.RootKeyName
            End If
            Return key.ShortName
        End Function

        ''' <summary>
        ''' The writer must implement IXmlSequenceWriter, or the cast throws InvalidCastException.
        ''' Each key becomes a "root" or "key" element with a name attribute. Values and children
        ''' are written before WriteEndElement, so children nest inside their parent. Flush runs
        ''' after every element, nested ones included.
        ''' </summary>
        Public Overrides Sub WriteOutRegistry(ByVal writer As ISequenceWriter)
            Dim xmlWriter As IXmlSequenceWriter

            xmlWriter = CType(writer, IXmlSequenceWriter)
            OnProcessing(New RegistrySerializationProcessingEventArgs(BaseKey, CurrentName, MachineName, RegistrySerializationDirection.Inbound))
            xmlWriter.WriteStartElement(If(IsRooted, "root", "key"))
            xmlWriter.WriteAttributeString("name", CurrentName)

            If Values IsNot Nothing Then
                For i As Integer = 0 To Values.Count - 1
                    writer.Write(Values(i).Name, Values(i))
                Next i
            End If

            If Keys IsNot Nothing Then
                For i As Integer = 0 To Keys.Length - 1
                    Keys(i).WriteOutRegistry(writer)
                Next i
            End If

            xmlWriter.WriteEndElement()
            xmlWriter.Flush()
        End Sub
    End Class

#End Region


End Namespace
