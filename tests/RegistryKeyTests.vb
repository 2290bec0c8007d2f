Public Class RegistryKeyTests
    Implements IDisposable

    Private ReadOnly root As RenroNor.Registry.RegistryKey

    Public Sub New()
        root = RegistryDatabase.CurrentUser.CreateSubKey("Software\RenroNorTests\Core")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        root.Close()
        Using user = RegistryDatabase.CurrentUser
            user.DeleteSubKeyTree("Software\RenroNorTests")
        End Using
    End Sub

    <Fact>
    Public Sub CreatesAndOpensSubKeys()
        root.CreateSubKey("A\B").Close()
        Using opened = RegistryDatabase.CurrentUser.OpenSubKey("software\renronortests\core\a")
            Assert.Equal("HKEY_CURRENT_USER\software\renronortests\core\a", opened.FullName)
            Assert.Equal(New String() {"B"}, opened.QuerySubKeyNames())
        End Using
        Assert.Null(root.OpenSubKey("Missing"))
    End Sub
End Class
