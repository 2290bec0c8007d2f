Imports System.Text
Imports System.Xml
Imports RenroNor.Registry

''' <summary>
''' Each instance builds Source with Text and Path and the subkeys A and B. Dispose deletes the
''' whole RenroNorTests tree.
''' </summary>
Public Class SnapshotTests
    Implements IDisposable

    Private Const Tree As String = "Software\RenroNorTests\Snapshot"
    ''' <summary>
    ''' A single CurrentUser key serves the whole instance. Dispose closes it only after deleting
    ''' the tree.
    ''' </summary>
    Private ReadOnly user As RenroNor.Registry.RegistryKey = RegistryDatabase.CurrentUser

    Public Sub New()
        Using key = user.CreateSubKey(Tree & "\Source")
            key.SetValue("Text", "hello")
            key.SetValue("Path", "%TEMP%", RegistryValueType.ExpandedString)
            Using child = key.CreateSubKey("A")
                child.SetValue("Number", 42)
                child.SetValue("Lines", New String() {"one", "two"})
            End Using
            key.CreateSubKey("B").SetValue("Bytes", New Byte() {1, 2})
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        user.DeleteSubKeyTree("Software\RenroNorTests")
        user.Close()
    End Sub

    <Fact>
    Public Sub CapturesByHiveAndPathAndByKeyRaisingProcessing()
        Dim byPath As New BinarySerializableRegistryKey()
        Dim processed As New List(Of String)
        ' Processing fires once for every key as it is captured, root first and then A and B. It
        ' reports the Outbound direction, the hive, and the path relative to the hive.
        AddHandler byPath.Processing, Sub(sender, e)
                                          Assert.Equal(RegistrySerializationDirection.Outbound, e.Direction)
                                          Assert.Equal(RegistryHive.CurrentUser, e.BaseKey)
                                          processed.Add(e.SubKeyName)
                                      End Sub
        byPath.CaptureRegistry(RegistryHive.CurrentUser, Tree & "\Source")
        Assert.Equal(New String() {Tree & "\Source", Tree & "\Source\A", Tree & "\Source\B"}, processed.ToArray())
        ' ToString gives the full name of the captured key, including the hive.
        Assert.Equal("HKEY_CURRENT_USER\" & Tree & "\Source", byPath.ToString())

        Dim byKey As New BinarySerializableRegistryKey()
        Using key = user.OpenSubKey(Tree & "\Source")
            byKey.CaptureRegistry(key)
        End Using
        ' Capturing from an open key must give the same bytes as capturing by hive and path.
        Assert.Equal(byPath.ToArray(), byKey.ToArray())
        ' Enumerating the snapshot yields only its child keys, A and B, not the captured key
        ' itself.
        Assert.Equal(New String() {"HKEY_CURRENT_USER\" & Tree & "\Source\A", "HKEY_CURRENT_USER\" & Tree & "\Source\B"}, byKey.Cast(Of Object).Select(Function(k) k.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub ReportsAKeyThatCannotBeReadAndGoesOn()
        Dim snapshot As New BinarySerializableRegistryKey()
        Dim failed As New List(Of String)
        AddHandler snapshot.Processing, Sub(sender, e)
                                            ' B is deleted while A is being processed, so reading
                                            ' B fails when the capture reaches it. ReadException
                                            ' reports that with an ArgumentNullException, and the
                                            ' capture goes on, leaving two children.
                                            If e.SubKeyName.EndsWith("\A") Then user.DeleteSubKeyTree(Tree & "\Source\B")
                                        End Sub
        AddHandler snapshot.ReadException, Sub(sender, e)
                                               Assert.IsType(Of ArgumentNullException)(e.GetException())
                                               failed.Add(e.SubKeyName)
                                           End Sub
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree & "\Source")
        Assert.Equal(New String() {Tree & "\Source\B"}, failed.ToArray())
        Assert.Equal(2, snapshot.Cast(Of Object).Count())
    End Sub

    <Fact>
    Public Sub MergesItsBytesIntoTheSameTree()
        ' Written in chunks, one of which ends inside a surrogate pair.
        Dim longName As String = "a" & String.Concat(Enumerable.Repeat(Char.ConvertFromUtf32(&H1F600), 100))
        ' The long name is 1 + 100 × 2 = 201 UTF-16 units, because each emoji takes a surrogate
        ' pair.
        Using key = user.OpenSubKey(Tree & "\Source", True)
            key.SetValue(longName, "smile")
            ' Non-ASCII value and key names must survive capture, merge and write.
            key.SetValue("Größe", "groß")
            key.CreateSubKey("Äpfel").Close()
        End Using
        Dim snapshot As New SerializableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree & "\Source")
        Dim copy As New SerializableRegistryKey()
        ' Merging into an empty snapshot must reproduce identical bytes and the same ToString.
        copy.Merge(snapshot)
        Assert.Equal(snapshot.ToArray(), copy.ToArray())
        Assert.Equal(snapshot.ToString(), copy.ToString())
        copy.WriteToRegistry(RegistryHive.CurrentUser, Tree & "\Target")
        Using target = user.OpenSubKey(Tree & "\Target")
            Assert.Equal("groß", target.QueryStringValue("Größe"))
            Assert.Equal("smile", target.QueryStringValue(longName))
            Assert.Contains("Äpfel", target.QuerySubKeyNames())
        End Using
    End Sub

    <Fact>
    Public Sub WritesTheTreeBackUnderAnotherPath()
        Using key = user.OpenSubKey(Tree & "\Source\B", True)
            ' The raw big-endian bytes should come back under Target as the same four bytes.
            key.SetValue("Big", New Byte() {0, 0, 0, 7}, RegistryValueType.DwordBigEndian)
        End Using
        Dim snapshot As New SerializableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree & "\Source")
        ' The tree is written under a different path, keeping each value's type and each subkey
        ' name.
        snapshot.WriteToRegistry(RegistryHive.CurrentUser, Tree & "\Target")
        Using target = user.OpenSubKey(Tree & "\Target")
            Assert.Equal("hello", target.QueryStringValue("Text"))
            Assert.Equal(RegistryValueType.ExpandedString, target.QueryValueType("Path"))
            Assert.Equal(New String() {"A", "B"}, target.QuerySubKeyNames())
        End Using
        Using child = user.OpenSubKey(Tree & "\Target\A")
            Assert.Equal(42, child.QueryDwordValue("Number"))
            Assert.Equal(New String() {"one", "two"}, child.QueryMultiStringValue("Lines"))
        End Using
        Using child = user.OpenSubKey(Tree & "\Target\B")
            Assert.Equal(New Byte() {1, 2}, child.QueryBinaryValue("Bytes"))
            Assert.Equal(New Byte() {0, 0, 0, 7}, child.QueryMultipleValues().Single(Function(v) v.Name = "Big").RawValue)
        End Using
    End Sub

    <Fact>
    Public Sub WritesOutRegText()
        Dim snapshot As New BinarySerializableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree & "\Source")
        Dim stream As New MemoryStream()
        ' AutoFlush makes sure the bytes are in the stream before ToArray reads it. WritePreamble
        ' adds the byte order mark that TrimStart removes before comparing.
        Dim writer As New StreamSequenceWriter(stream)
        writer.AutoFlush = True
        writer.WritePreamble()
        snapshot.WriteOutRegistry(writer)
        Dim text = Encoding.Unicode.GetString(stream.ToArray()).TrimStart(ChrW(&HFEFF))
        Dim nl = Environment.NewLine
        Dim root = "HKEY_CURRENT_USER\" & Tree & "\Source"
        ' The expected text is a header, a blank line, and then one bracketed block per key
        ' followed by its values. The expanded and multi-string values are written as typed hex
        ' byte lists and the DWORD as eight hex digits.
        Assert.Equal("Windows Registry Editor Version 5.00" & nl & nl &
                     "[" & root & "]" & nl & """Text""=""hello""" & nl & """Path""=hex(2):25,00,54,00,45,00,4d,00,50,00,25,00" & nl & nl &
                     "[" & root & "\A]" & nl & """Number""=dword:0000002a" & nl & """Lines""=hex(7):6f,00,6e,00,65,00,00,00,74,00,77,00,6f,00,00,00,00,00" & nl & nl &
                     "[" & root & "\B]" & nl & """Bytes""=hex:01,02" & nl, text)
        writer.Close()
    End Sub

    ''' <summary>
    ''' This writer forwards to an XmlWriter in fragment mode, so several top-level elements may
    ''' appear.
    ''' </summary>
    Private Class XmlSequence
        Implements IXmlSequenceWriter

        Public ReadOnly Writer As XmlWriter

        Public Sub New(ByVal output As StringBuilder)
            Writer = XmlWriter.Create(output, New XmlWriterSettings With {.ConformanceLevel = ConformanceLevel.Fragment})
        End Sub

        Public Sub Write(ByVal text As String) Implements ISequenceWriter.Write
            Writer.WriteString(text)
        End Sub

        Public Sub Write(ByVal name As String, ByVal value As ValueEntry) Implements ISequenceWriter.Write
            Writer.WriteStartElement("value")
            Writer.WriteAttributeString("name", name)
            ' Convert.ToString gives an array's type name, which is why Lines and Bytes come out
            ' as System.String[] and System.Byte[].
            Writer.WriteString(Convert.ToString(value.Data))
            Writer.WriteEndElement()
        End Sub

        Public Sub WriteStartElement(ByVal localName As String) Implements IXmlSequenceWriter.WriteStartElement
            Writer.WriteStartElement(localName)
        End Sub

        Public Sub WriteAttributeString(ByVal localName As String, ByVal value As String) Implements IXmlSequenceWriter.WriteAttributeString
            Writer.WriteAttributeString(localName, value)
        End Sub

        Public Sub WriteEndElement() Implements IXmlSequenceWriter.WriteEndElement
            Writer.WriteEndElement()
        End Sub

        Public Sub Flush() Implements IXmlSequenceWriter.Flush
            Writer.Flush()
        End Sub
    End Class

    <Fact>
    Public Sub WritesOutXmlElements()
        Dim snapshot As New XmlSerializableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree & "\Source")
        Dim output As New StringBuilder()
        snapshot.WriteOutRegistry(New XmlSequence(output))
        ' Key elements nest as the keys do, each named by its path relative to the hive. A key's
        ' values come before its subkeys.
        Assert.Equal("<key name=""" & Tree & "\Source""><value name=""Text"">hello</value><value name=""Path"">%TEMP%</value>" &
                     "<key name=""" & Tree & "\Source\A""><value name=""Number"">42</value><value name=""Lines"">System.String[]</value></key>" &
                     "<key name=""" & Tree & "\Source\B""><value name=""Bytes"">System.Byte[]</value></key></key>", output.ToString())
        Dim merged As New XmlSerializableRegistryKey()
        ' Merging the snapshot into a new one must write out exactly the same XML.
        merged.Merge(snapshot)
        Dim again As New StringBuilder()
        merged.WriteOutRegistry(New XmlSequence(again))
        Assert.Equal(output.ToString(), again.ToString())

        ' A snapshot taken from a hive's base key is expected to write only a self-closed root
        ' element named after the hive.
        Dim hive As New XmlSerializableRegistryKey()
        Using key = RegistryDatabase.CurrentConfig
            hive.CaptureRegistry(key)
        End Using
        output.Clear()
        hive.WriteOutRegistry(New XmlSequence(output))
        Assert.Equal("<root name=""HKEY_CURRENT_CONFIG"" />", output.ToString())
    End Sub
End Class
