''' <summary>
''' Tests IconCopy with a tiny icon file. Copy puts it, under the same name, in the fixed icon
''' folder below the drive root, and Verify returns that path until the source length changes, then
''' returns empty. Copying a missing file returns empty.
''' </summary>
Public Class IconCopyTests
    Inherits TempFolderTest

    <Fact>
    Public Sub CopyPutsIconUnderDriveRootAndVerifyComparesLength()
        Dim icon As New FileInfo(Path.Combine(Folder.FullName, Path.GetRandomFileName() & ".ico"))
        File.WriteAllBytes(icon.FullName, {0, 0, 1, 0})
        Dim copied As String = IconCopy.Copy(icon, Folder)
        Try
            Assert.Equal(Path.Combine(Folder.Root.FullName, "Icons\Talnotra.net\DriveIconChanger", icon.Name), copied)
            Assert.True(File.Exists(copied))
            Assert.Equal(copied, IconCopy.Verify(icon, Folder))

            File.WriteAllBytes(icon.FullName, {0, 0, 1, 0, 0})
            icon.Refresh()
            Assert.Equal("", IconCopy.Verify(icon, Folder))
        Finally
            File.Delete(copied)
        End Try
    End Sub

    <Fact>
    Public Sub CopyOfMissingIconGivesEmpty()
        Assert.Equal("", IconCopy.Copy(New FileInfo(Path.Combine(Folder.FullName, "none.ico")), Folder))
    End Sub
End Class
