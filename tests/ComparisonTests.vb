Imports RenroNor.Collections
Imports RenroNor.Registry

''' <summary>
''' Checks ComparableRegistryKey, a snapshot of registry keys that is captured from a hive and path
''' or from an open key and later compared with the live registry. The constructor makes Watched
''' with the values A="1" and B=2 and the child Old, plus a sibling Other under Tree; Dispose closes
''' the open key and deletes the whole test tree. Evaluate makes one change, runs one comparison and
''' collects what it reports, while AssertDisparity expects exactly one disparity on Watched with
''' the given old and new data. The later tests cover lookup, cursors and removal inside the
''' snapshot.
''' </summary>
Public Class ComparisonTests
    Implements IDisposable

    Private Const Tree As String = "Software\RenroNorTests\Compare"
    Private Const Watched As String = Tree & "\Watched"
    Private ReadOnly user As RenroNor.Registry.RegistryKey = RegistryDatabase.CurrentUser
    ''' <summary>
    ''' Kept open from the constructor so tests can change Watched directly; Dispose closes it
    ''' before the tree is deleted.
    ''' </summary>
    Private ReadOnly key As RenroNor.Registry.RegistryKey

    Public Sub New()
        key = user.CreateSubKey(Watched)
        key.SetValue("A", "1")
        key.SetValue("B", 2)
        key.CreateSubKey("Old").Close()
        user.CreateSubKey(Tree & "\Other").Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        key.Close()
        user.DeleteSubKeyTree("Software\RenroNorTests")
        user.Close()
    End Sub

    ''' <summary>The disparities that one evaluation reports, after a change made a moment later.</summary>
    Private Shared Function Evaluate(ByVal snapshot As ComparableRegistryKey, ByVal change As Action) As List(Of RegistryDisparity)
        Dim found As New List(Of RegistryDisparity)
        ' A 20 ms pause comes before every change, between it and the previous capture or
        ' evaluation.
        Threading.Thread.Sleep(20)
        change()
        ' Each disparity reaches the callback together with the state object given as the second
        ' argument, which is checked on every call.
        snapshot.EvaluateIsEquals(Sub(d, state)
                                      Assert.Equal("state", state)
                                      found.Add(d)
                                  End Sub, "state")
        Return found
    End Function

    Private Shared Sub AssertDisparity(ByVal found As List(Of RegistryDisparity), ByVal state As RegistryDisparityState, ByVal oldValue As Object, ByVal newValue As Object)
        ' Single fails unless exactly one disparity was reported.
        Dim d As RegistryDisparity = Assert.Single(found)
        Assert.Equal(state, d.State)
        Assert.Equal(RegistryHive.CurrentUser, d.BaseKey)
        Assert.Equal(Watched, d.KeyName)
        ' Old and new values can arrive as ValueEntry objects or as plain data; both sides are
        ' reduced to their data first, so "1" matches a ValueEntry whose Data is "1".
        Assert.Equal(If(TypeOf oldValue Is ValueEntry, CType(oldValue, ValueEntry).Data, oldValue), If(TypeOf d.OldValue Is ValueEntry, CType(d.OldValue, ValueEntry).Data, d.OldValue))
        Assert.Equal(If(TypeOf newValue Is ValueEntry, CType(newValue, ValueEntry).Data, newValue), If(TypeOf d.NewValue Is ValueEntry, CType(d.NewValue, ValueEntry).Data, d.NewValue))
    End Sub

    <Fact>
    Public Sub CapturesByHiveAndPathAndByKey()
        Dim byPath As New ComparableRegistryKey()
        byPath.CaptureRegistry(RegistryHive.CurrentUser, Tree)
        Assert.Equal("HKEY_CURRENT_USER\" & Tree, byPath.ToString())
        ' Capturing Tree gives two top-level keys, Watched and Other.
        Assert.Equal(2, byPath.Count)
        ' Contains finds a nested key and ignores case, so "old" matches Old.
        Assert.True(byPath.Contains(RegistryHive.CurrentUser, Watched & "\old"))

        Dim byKey As New ComparableRegistryKey()
        ' Capturing from an open key names the snapshot the same way as capturing by hive and
        ' path.
        byKey.CaptureRegistry(key)
        Assert.Equal("HKEY_CURRENT_USER\" & Watched, byKey.ToString())
        ' Enumerating gives the child keys of the captured key, here only Old.
        Assert.Equal(New String() {"HKEY_CURRENT_USER\" & Watched & "\Old"}, byKey.Cast(Of Object)().Select(Function(k) k.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub ReportsEachChangeOnceWithItsValues()
        Dim snapshot As New ComparableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree)

        ' With no change there is nothing to report.
        Assert.Empty(Evaluate(snapshot, Sub() Return))
        AssertDisparity(Evaluate(snapshot, Sub() key.SetValue("A", "changed")), RegistryDisparityState.ValueChanged, "1", "changed")
        ' A new value name gives NewName, with Nothing as the old value and 3 as the new.
        AssertDisparity(Evaluate(snapshot, Sub() key.SetValue("C", 3)), RegistryDisparityState.NewName, Nothing, 3)
        AssertDisparity(Evaluate(snapshot, Sub() key.DeleteValue("B")), RegistryDisparityState.NameDeparted, 2, Nothing)
        ' A new subkey gives NewValue, with the key name as the new value; deleting a subkey on
        ' the next line gives ValueDeparted.
        AssertDisparity(Evaluate(snapshot, Sub() key.CreateSubKey("New").Close()), RegistryDisparityState.NewValue, Nothing, "New")
        AssertDisparity(Evaluate(snapshot, Sub() key.DeleteSubKey("Old")), RegistryDisparityState.ValueDeparted, "Old", Nothing)
        ' Each change is reported only once: after reporting, the snapshot holds the new state, so
        ' a repeat evaluation with no change is empty.
        Assert.Empty(Evaluate(snapshot, Sub() Return))
    End Sub

    <Fact>
    Public Sub ReportsChangesOnTheCapturedKeyAndSeveralAtOnceBelowIt()
        ' Builds C\G\GG with one value at each level before the capture.
        Using c = key.CreateSubKey("C"), g = c.CreateSubKey("G"), gg = g.CreateSubKey("GG")
            c.SetValue("V", "one")
            g.SetValue("gv", 10)
            gg.SetValue("ggv", "deep")
        End Using
        Dim snapshot As New ComparableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Watched)

        AssertDisparity(Evaluate(snapshot, Sub() key.SetValue("A", "t2")), RegistryDisparityState.ValueChanged, "1", "t2")
        Dim deep = Evaluate(snapshot, Sub()
                                          key.OpenSubKey("C\G", True).SetValue("gv", 11)
                                          key.OpenSubKey("C\G\GG", True).SetValue("ggv", "deeper")
                                      End Sub)
        ' Changes at two depths in one pass give one disparity per changed key, parent before
        ' child.
        Assert.Equal(New String() {Watched & "\C\G", Watched & "\C\G\GG"}, deep.Select(Function(d) d.KeyName).ToArray())
        Dim both = Evaluate(snapshot, Sub()
                                          Using c = key.OpenSubKey("C", True)
                                              c.SetValue("V", "uno")
                                              c.SetValue("D", 4)
                                          End Using
                                      End Sub)
        ' Two changes on one key come as two disparities, the changed value before the added one.
        Assert.Equal(New RegistryDisparityState() {RegistryDisparityState.ValueChanged, RegistryDisparityState.NewName}, both.Select(Function(d) d.State).ToArray())
        ' Deleting the captured key itself reports nothing.
        Assert.Empty(Evaluate(snapshot, Sub() user.DeleteSubKeyTree(Watched)))
    End Sub

    <Fact>
    Public Sub FollowsAKeyThatIsDeletedAndCreatedAgainOrRenamed()
        Dim snapshot As New ComparableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree)

        AssertDisparity(Evaluate(snapshot, Sub() key.DeleteSubKey("Old")), RegistryDisparityState.ValueDeparted, "Old", Nothing)
        ' Recreating Old with a value gives two disparities, one for the key and one for its
        ' value.
        Assert.Equal(2, Evaluate(snapshot, Sub() key.CreateSubKey("Old").SetValue("ov", 6)).Count)
        ' The snapshot now follows the recreated key, so a single value change gives exactly one
        ' disparity.
        Assert.Single(Evaluate(snapshot, Sub() key.OpenSubKey("Old", True).SetValue("ov", 7)))
        ' A rename is reported as ValueRenamed from Old to Renamed, and the snapshot drops the old
        ' path.
        AssertDisparity(Evaluate(snapshot, Sub() key.OpenSubKey("Old", True).RenameKey(Watched & "\Renamed")), RegistryDisparityState.ValueRenamed, "Old", "Renamed")
        Assert.False(snapshot.Contains(RegistryHive.CurrentUser, Watched & "\Old"))
        Assert.Single(Evaluate(snapshot, Sub() key.OpenSubKey("Renamed", True).SetValue("ov", 8)))
        Assert.True(snapshot.Remove(RegistryHive.CurrentUser, Tree & "\Other"))
        ' Other was taken out of the snapshot beforehand, yet deleting it still gives exactly one
        ' disparity.
        Assert.Single(Evaluate(snapshot, Sub() user.DeleteSubKey(Tree & "\Other")))
    End Sub

    <Fact>
    Public Sub ACursorInsertsAndRemovesInTheListOfItsKey()
        Dim snapshot As New ComparableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree)
        user.CreateSubKey(Tree & "\Extra").Close()
        Dim extra As New ComparableRegistryKey()
        extra.CaptureRegistry(RegistryHive.CurrentUser, Tree & "\Extra")

        ' A cursor at Old inserts the Extra snapshot after it, in Watched's own list of keys, so
        ' Watched then holds two.
        snapshot.FindPosition(RegistryHive.CurrentUser, Watched & "\Old").InsertAfter(extra)
        Dim watchedKey = snapshot.Find(RegistryHive.CurrentUser, Watched)
        Assert.Equal(2, watchedKey.Count)
        ' The cursor found for Extra removes it from Watched's list; the top level keeps its two
        ' keys.
        snapshot.FindPosition(RegistryHive.CurrentUser, Tree & "\Extra").Remove()
        Assert.Equal(2, snapshot.Count)
        Assert.Equal(1, watchedKey.Count)
    End Sub

    <Fact>
    Public Sub FindsPositionsAndRemovesChildKeys()
        Dim snapshot As New ComparableRegistryKey()
        snapshot.CaptureRegistry(RegistryHive.CurrentUser, Tree)

        ' Find ignores case in the path.
        Assert.Equal("HKEY_CURRENT_USER\" & Watched, snapshot.Find(RegistryHive.CurrentUser, Watched.ToUpper()).ToString())
        ' Without the third argument a child such as Old is not found; with True it is, while
        ' another hive still gives Nothing.
        Assert.Null(snapshot.Find(RegistryHive.CurrentUser, Watched & "\Old"))
        Assert.Null(snapshot.Find(RegistryHive.LocalMachine, Watched, True))
        Assert.NotNull(snapshot.Find(RegistryHive.CurrentUser, Watched & "\Old", True))

        Dim cursor As ICursor = snapshot.FindPosition(RegistryHive.CurrentUser, Tree & "\Other")
        Assert.Equal("HKEY_CURRENT_USER\" & Tree & "\Other", cursor.Item.ToString())
        ' Inserting anything but a snapshot key throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() cursor.InsertAfter("not a key"))
        ' Inserting before Other makes three keys at the top level; Remove then takes out the
        ' cursor's item, Other.
        cursor.InsertBefore(New ComparableRegistryKey())
        Assert.Equal(3, snapshot.Count)
        cursor.Remove()
        ' Two slots, for the two keys left at the top level.
        Dim keys(1) As ComparableRegistryKey
        snapshot.CopyTo(keys, 0)
        Assert.Equal("HKEY_CURRENT_USER\" & Watched, keys(0).ToString())

        ' Remove with True reaches a nested key and returns True; a second attempt returns False
        ' because it is gone.
        Assert.True(snapshot.Remove(RegistryHive.CurrentUser, Watched & "\Old", True))
        Assert.False(snapshot.Contains(RegistryHive.CurrentUser, Watched & "\Old"))
        Assert.False(snapshot.Remove(RegistryHive.CurrentUser, Watched & "\Old"))
        Assert.True(snapshot.Remove(RegistryHive.CurrentUser, Watched))
        ' After Watched is removed, detaching the first key empties the top level.
        snapshot.DetachFirst()
        Assert.Equal(0, snapshot.Count)
    End Sub
End Class
