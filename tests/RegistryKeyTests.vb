Imports System.ComponentModel
Imports RenroNor.Registry

''' <summary>
''' xUnit creates a new instance for every test. The constructor creates the Core key and a temp
''' folder, and Dispose removes the whole RenroNorTests tree and the folder, so no test sees
''' another's keys or files.
''' </summary>
Public Class RegistryKeyTests
    Implements IDisposable

    ''' <summary>
    ''' This key comes from CreateSubKey and so can be written. Dispose closes it before deleting
    ''' its tree.
    ''' </summary>
    Private ReadOnly root As RenroNor.Registry.RegistryKey
    ''' <summary>
    ''' The folder name is a new Guid, so each instance gets its own directory for export files.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        root = RegistryDatabase.CurrentUser.CreateSubKey("Software\RenroNorTests\Core")
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        root.Close()
        Using user = RegistryDatabase.CurrentUser
            user.DeleteSubKeyTree("Software\RenroNorTests")
        End Using
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Writes one value of each kind the tests read back. The Qword is passed as eight raw bytes
    ''' with its type given explicitly.
    ''' </summary>
    Private Sub Fill(ByVal key As RenroNor.Registry.RegistryKey)
        key.SetValue("Text", "hello")
        key.SetValue("Path", "%HOME%\x", RegistryValueType.ExpandedString)
        key.SetValue("Number", 42)
        key.SetValue("Lines", New String() {"one", "two"})
        key.SetValue("Bytes", New Byte() {1, 2, 255})
        key.SetValue("Big", BitConverter.GetBytes(1234567890123L), RegistryValueType.Qword)
    End Sub

    <Fact>
    Public Sub CreatesAndOpensSubKeys()
        root.CreateSubKey("A\B").Close()
        ' The key is opened with a lower-case path, so lookup ignores case. FullName is expected
        ' to echo the spelling that was asked for, prefixed with the hive name.
        Using opened = RegistryDatabase.CurrentUser.OpenSubKey("software\renronortests\core\a")
            Assert.Equal("HKEY_CURRENT_USER\software\renronortests\core\a", opened.FullName)
            Assert.Equal(New String() {"B"}, opened.QuerySubKeyNames())
        End Using
        ' A missing subkey yields Nothing rather than an exception.
        Assert.Null(root.OpenSubKey("Missing"))
    End Sub

    <Fact>
    Public Sub SetsAndReadsBackEachValueType()
        Fill(root)
        Assert.Equal("hello", root.QueryStringValue("Text"))
        ' Querying the expanded string substitutes HOME, yet QueryValueType still reports
        ' ExpandedString.
        Assert.Equal(Environment.GetEnvironmentVariable("HOME") & "\x", root.QueryExpandedStringValue("Path"))
        Assert.Equal(RegistryValueType.ExpandedString, root.QueryValueType("Path"))
        Assert.Equal(42, root.QueryDwordValue("Number"))
        Assert.Equal(New String() {"one", "two"}, root.QueryMultiStringValue("Lines"))
        Assert.Equal(New Byte() {1, 2, 255}, root.QueryBinaryValue("Bytes"))
        Dim type As RegistryValueType
        ' QueryRawValue returns the stored bytes and reports the stored type through its ByRef
        ' argument.
        Assert.Equal(1234567890123L, BitConverter.ToInt64(root.QueryRawValue("Big", type), 0))
        Assert.Equal(RegistryValueType.Qword, type)

        Dim entries = root.QueryMultipleValues()
        ' QueryMultipleValues is expected to list the values in the order they were written.
        Assert.Equal(New String() {"Text", "Path", "Number", "Lines", "Bytes", "Big"}, entries.Select(Function(e) e.Name).ToArray())
        Assert.Equal("hello", entries(0).Data)
        Assert.Equal(42, entries(2).Data)
        Assert.Equal(New String() {"one", "two"}, entries(3).Data)
        Assert.Equal(RegistryValueType.Qword, entries(5).Type)

        ' With DwordBigEndian, 7 is stored most significant byte first as {0, 0, 0, 7}, and
        ' QueryDwordValue turns those bytes back into 7.
        root.SetValue("Swapped", 7, RegistryValueType.DwordBigEndian)
        Assert.Equal(New Byte() {0, 0, 0, 7}, root.QueryRawValue("Swapped", type))
        Assert.Equal(7, root.QueryDwordValue("Swapped"))
        ' i Mod 251 + 1 keeps every byte between 1 and 251; for example i = 250 gives 251 and i =
        ' 251 gives 1. The 20000 bytes check that QueryMultipleValues returns a large value whole.
        Dim large = Enumerable.Range(0, 20000).Select(Function(i) CByte(i Mod 251 + 1)).ToArray()
        root.SetValue("Large", large)
        Assert.Equal(large, root.QueryMultipleValues().Single(Function(e) e.Name = "Large").Data)
    End Sub

    <Fact>
    Public Sub SetValueTakesAByteArrayAsItIsForEveryType()
        For Each kind In New RegistryValueType() {RegistryValueType.DwordBigEndian, RegistryValueType.Link, RegistryValueType.ExpandedString}
            ' Every pass overwrites the same Raw value, so Single finds exactly one entry. The
            ' bytes are expected back unchanged whatever type is declared.
            root.SetValue("Raw", New Byte() {0, 0, 0, 7}, kind)
            Dim entry = root.QueryMultipleValues().Single()
            Assert.Equal(New Byte() {0, 0, 0, 7}, entry.RawValue)
            Assert.Equal(kind, entry.Type)
        Next
    End Sub

    <Fact>
    Public Sub CountsAndNamesValuesAndSubKeys()
        root.CreateSubKey("X").Close()
        root.CreateSubKey("Y").Close()
        root.SetValue("V", 1)
        Assert.Equal(2, root.SubKeyCount)
        Assert.Equal(1, root.ValueCount)
        Assert.Equal(New String() {"X", "Y"}, root.QuerySubKeyNames())
        Assert.Equal(New String() {"V"}, root.QueryValueNames())
        ' The existence checks ignore case, so "x" finds X and "v" finds V.
        Assert.True(root.QueryOnKeyExist("x"))
        Assert.True(root.QueryOnValueExist("v"))
        Assert.False(root.QueryOnValueExist("w"))
    End Sub

    <Fact>
    Public Sub LastWriteTimeMovesOnAWrite()
        ' The 20 ms pause lets the write time rise above the earlier reading. The second assert
        ' also requires LastWriteTime in local time, within a minute of now.
        Dim before = root.LastWriteTime
        Threading.Thread.Sleep(20)
        root.SetValue("V", 1)
        Assert.True(root.LastWriteTime > before)
        Assert.True(Math.Abs((root.LastWriteTime - DateTime.Now).TotalMinutes) < 1)
    End Sub

    <Fact>
    Public Sub DeletesValuesKeysAndTrees()
        root.SetValue("V", 1)
        root.DeleteValue("V")
        Assert.Equal(0, root.ValueCount)
        root.CreateSubKey("Leaf").Close()
        root.DeleteSubKey("Leaf")
        root.CreateSubKey("Tree\A\B").Close()
        root.CreateSubKey("Tree\C").Close()
        ' DeleteSubKey refuses a key that has subkeys. DeleteSubKeyTree removes it along with all
        ' its descendants.
        Assert.Throws(Of InvalidOperationException)(Sub() root.DeleteSubKey("Tree"))
        root.DeleteSubKeyTree("Tree")
        Assert.Equal(0, root.SubKeyCount)
        ' Deleting a missing key raises IOException, while deleting a missing value raises
        ' ArgumentException.
        Assert.Throws(Of IOException)(Sub() root.DeleteSubKey("Tree"))
        Assert.Throws(Of ArgumentException)(Sub() root.DeleteValue("V"))
        ' The open handle outlives deletion of its key, and any further operation through it fails
        ' with Win32Exception.
        Using gone = root.CreateSubKey("Gone")
            gone.SetValue("V", 1)
            root.DeleteSubKeyTree("Gone")
            Assert.Throws(Of Win32Exception)(Sub() gone.DeleteValue("V"))
        End Using
    End Sub

    <Fact>
    Public Sub RenamesKeysAndValues()
        Using source = root.CreateSubKey("Old")
            source.SetValue("V", "data")
            source.CreateSubKey("Child").Close()
            source.RenameValue("V", "W")
            Assert.Equal(New String() {"W"}, source.QueryValueNames())
            ' RenameKey takes the full path from the hive root, not a name relative to the parent.
            ' The values and the Child subkey move along with the key.
            source.RenameKey("Software\RenroNorTests\Core\New")
        End Using
        Assert.Equal(New String() {"New"}, root.QuerySubKeyNames())
        Using renamed = root.OpenSubKey("New")
            Assert.Equal("data", renamed.QueryStringValue("W"))
            Assert.Equal(New String() {"Child"}, renamed.QuerySubKeyNames())
        End Using
    End Sub

    <Fact>
    Public Sub RenameOntoAnExistingKeyIsRefusedAndKeepsBoth()
        root.CreateSubKey("Taken").SetValue("V", 1)
        Using source = root.CreateSubKey("Source")
            ' Renaming onto an existing key is refused, and both keys keep their data.
            Assert.Throws(Of InvalidOperationException)(Sub() source.RenameKey("Software\RenroNorTests\Core\Taken"))
        End Using
        ' The subkey names are expected in creation order, Taken before Source.
        Assert.Equal(New String() {"Taken", "Source"}, root.QuerySubKeyNames())
        Using taken = root.OpenSubKey("Taken")
            Assert.Equal(1, taken.QueryDwordValue("V"))
        End Using
        Using source = root.OpenSubKey("Source", True)
            source.SetValue("A", 1)
            source.SetValue("B", 2)
            ' "b" clashes with the existing B when case is ignored, so the rename is refused and B
            ' still holds 2.
            Assert.Throws(Of ArgumentException)(Sub() source.RenameValue("A", "b"))
            ' Renaming a value that does not exist raises InvalidOperationException.
            Assert.Throws(Of InvalidOperationException)(Sub() source.RenameValue("Missing", "C"))
            Assert.Equal(2, source.QueryDwordValue("B"))
        End Using
    End Sub

    <Fact>
    Public Sub CopiesATreeToAnotherKey()
        Using source = root.CreateSubKey("From")
            source.SetValue("V", "top")
            source.CreateSubKey("Inner").SetValue("N", 7)
            Using target = root.CreateSubKey("To")
                ' CopyTo copies values and subkeys recursively, so To\Inner ends up with N = 7.
                source.CopyTo(target)
            End Using
        End Using
        Using copied = root.OpenSubKey("To\Inner")
            Assert.Equal(7, copied.QueryDwordValue("N"))
        End Using
        Using copied = root.OpenSubKey("To")
            Assert.Equal("top", copied.QueryStringValue("V"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyRenameKeyAndRenameValueKeepEachValuesType()
        ' RenameValue, CopyTo and RenameKey must each keep a value's type and raw data. The
        ' ExpandedString must stay unexpanded, and the Qword must stay eight bytes.
        Using source = root.CreateSubKey("From")
            source.SetValue("Home", "%HOME%\x", RegistryValueType.ExpandedString)
            source.SetValue("Big", BitConverter.GetBytes(42L), RegistryValueType.Qword)
            source.CreateSubKey("Inner").SetValue("Home", "%HOME%\x", RegistryValueType.ExpandedString)
            source.RenameValue("Home", "Home2")
            source.RenameValue("Big", "Big2")
            Using target = root.CreateSubKey("To")
                source.CopyTo(target)
            End Using
            source.RenameKey("Software\RenroNorTests\Core\Renamed")
        End Using
        For Each name In New String() {"To", "Renamed", "Renamed\Inner"}
            Using copied = root.OpenSubKey(name)
                For Each entry In copied.QueryMultipleValues()
                    Assert.Equal(If(entry.Name.StartsWith("Home"), RegistryValueType.ExpandedString, RegistryValueType.Qword), entry.Type)
                    ' For an ExpandedString entry, Data holds the unexpanded text, unlike
                    ' QueryExpandedStringValue.
                    Assert.Equal(If(entry.Name.StartsWith("Home"), CObj("%HOME%\x"), BitConverter.GetBytes(42L)), entry.Data)
                Next
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Enumerating a key yields the paths of all its descendants, each relative to that key.
    ''' </summary>
    Private Shared Function Paths(ByVal key As RenroNor.Registry.RegistryKey) As List(Of String)
        Dim found As New List(Of String)
        For Each path As String In key
            found.Add(path)
        Next
        Return found
    End Function

    <Fact>
    Public Sub EnumeratesEveryPathBelowTheKeyRelativeToIt()
        root.CreateSubKey("A").Close()
        root.CreateSubKey("B\C\D").Close()
        ' Each parent is expected before its children, and B's branch comes out in full as B, B\C,
        ' B\C\D.
        Assert.Equal(New String() {"A", "B", "B\C", "B\C\D"}, Paths(root))
        Using users = RegistryDatabase.Users
            ' This key lies outside the tree Dispose deletes and its name contains a space, so the
            ' Finally block removes it even when the assert fails.
            users.CreateSubKey("My Key\Child\Grand").Close()
            Try
                Assert.Contains("My Key\Child\Grand", Paths(users))
            Finally
                users.DeleteSubKeyTree("My Key")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ExportsToRegTextAndXml()
        Fill(root.CreateSubKey("Inner"))
        Dim text = Path.Combine(folder, "out.reg")
        ' ToBinary writes registry-editor text. Keys appear in brackets with the hive name, and a
        ' DWORD of 42 appears as eight hex digits.
        root.ToBinary(text)
        Dim lines = File.ReadAllLines(text)
        Assert.Equal("Windows Registry Editor Version 5.00", lines(0))
        Assert.Contains("[HKEY_CURRENT_USER\Software\RenroNorTests\Core\Inner]", lines)
        Assert.Contains("""Text""=""hello""", lines)
        Assert.Contains("""Number""=dword:0000002a", lines)
        Assert.Contains("""Bytes""=hex:01,02,ff", lines)
        ' Expanded strings and qwords are written as typed hex byte lists, not as text.
        Assert.Contains(lines, Function(line) line.StartsWith("""Path""=hex(2):25,00,48,00"))
        Assert.Contains(lines, Function(line) line.StartsWith("""Big""=hex(b):"))
        ' An existing file is refused. An .xml path is refused as well, although ToXml accepts
        ' that same path just below.
        Assert.Throws(Of ArgumentException)(Sub() root.ToBinary(text))
        Assert.Throws(Of ArgumentException)(Sub() root.ToBinary(Path.Combine(folder, "out.xml")))

        Dim xml = Path.Combine(folder, "out.xml")
        root.ToXml(xml)
        Dim document = System.Xml.Linq.XDocument.Load(xml)
        ' In the XML, key names are relative to the hive, and a multi-string value is written as
        ' one string element per line.
        Dim key = document.Descendants("key").Single(Function(k) k.Attribute("name").Value = "Software\RenroNorTests\Core\Inner")
        Assert.Equal("hello", key.Elements("value").Single(Function(v) v.Attribute("name").Value = "Text").Value)
        Assert.Equal(New String() {"one", "two"}, key.Elements("value").Single(Function(v) v.Attribute("type").Value = "multi").Elements("string").Select(Function(s) s.Value).ToArray())
    End Sub

    <Fact>
    Public Sub RefusesClosedKeysOverLongNamesAndWrongTypes()
        root.SetValue("Number", 1)
        ' Reading a DWORD as a string raises InvalidOperationException, and reading a missing
        ' value raises IOException.
        Assert.Throws(Of InvalidOperationException)(Sub() root.QueryStringValue("Number"))
        Assert.Throws(Of IOException)(Sub() root.QueryStringValue("Missing"))
        ' Key and value names 255 characters long are both rejected.
        Assert.Throws(Of ArgumentException)(Sub() root.CreateSubKey(New String("k"c, 255)))
        Assert.Throws(Of ArgumentException)(Sub() root.SetValue(New String("v"c, 255), 1))
        ' A Long given without an explicit type is rejected, and nothing is written.
        Assert.Throws(Of ArgumentException)(Sub() root.SetValue("Long", 5L))
        Assert.False(root.QueryOnValueExist("Long"))
        ' OpenSubKey without the writable flag gives a key that refuses writes.
        Using readOnlyKey = RegistryDatabase.CurrentUser.OpenSubKey("Software\RenroNorTests\Core")
            Assert.Throws(Of UnauthorizedAccessException)(Sub() readOnlyKey.SetValue("V", 1))
        End Using
        Dim closed = root.CreateSubKey("Closed")
        closed.Close()
        Assert.Throws(Of ObjectDisposedException)(Sub() closed.QueryValueNames())
        ' A remote open of an unknown host is expected to fail with native code 53. A remote open
        ' naming this machine succeeds and sees the test tree.
        Dim ex = Assert.Throws(Of Win32Exception)(Function() RegistryDatabase.OpenRemoteBaseKey(RegistryHive.LocalMachine, "\\elsewhere"))
        Assert.Equal(53, ex.NativeErrorCode)
        Using remote = RegistryDatabase.OpenRemoteBaseKey(RegistryHive.CurrentUser, "\\" & Environment.MachineName)
            Assert.True(remote.QueryOnKeyExist("Software\RenroNorTests\Core"))
        End Using
    End Sub

    <Fact>
    Public Sub WatcherReportsAChangeBelowTheKey()
        Dim changed As New Threading.ManualResetEvent(False)
        ' The filter is LastSet. Creating subkey A raises nothing within 200 ms, but setting a
        ' value in A is expected to be reported within 5 seconds. WaitForChanged has to come
        ' before the writes.
        Dim watcher = RegistryWatcher.Initialize(root, RegistryNotifyChangeFilters.LastSet, True)
        AddHandler watcher.RegistryChanged, Sub(sender, e) changed.Set()
        watcher.WaitForChanged()
        root.CreateSubKey("A").Close()
        Assert.False(changed.WaitOne(200))
        root.OpenSubKey("A", True).SetValue("V", 1)
        Assert.True(changed.WaitOne(5000))
    End Sub
End Class
