Imports System.IO
Imports Xunit

Public Class SharedMethodsTests

    <Fact>
    Public Sub CreateDirectoryMakesNestedFolders()
        Dim root = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
        Dim nested = Path.Combine(root, "a", "b")
        Assert.True(SharedMethods.CreateDirectory(nested, True))
        Assert.True(Directory.Exists(nested))
        ' Asking again for a folder that already exists still returns True.
        Assert.True(SharedMethods.CreateDirectory(nested, True))
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub CreateDirectoryWithoutAPathIsFalse()
        ' Both an empty path and a lone backslash return False.
        Assert.False(SharedMethods.CreateDirectory(""))
        Assert.False(SharedMethods.CreateDirectory("\"))
    End Sub

End Class
