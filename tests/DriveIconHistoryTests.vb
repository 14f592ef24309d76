''' <summary>
''' Tests DriveIconHistory, which keeps original, current and previous slots, each with a path, a
''' time and a disable flag. A second save followed by a load shows that the first original
''' survives, the earlier current icon moves to the previous slot, and quotes around stored paths
''' are dropped. Reverting to the previous icon swaps current and previous. Reverting to the
''' original copies it into current, moves current to previous and marks both disabled.
''' AutorunInfValue drops the drive and the quotes and splits off a numeric index, falling back to
''' 0. IsThisApplicationSetPath accepts only a drive-relative path in the program's icon folder with
''' index 0, in any case.
''' </summary>
Public Class DriveIconHistoryTests
    Inherits TempFolderTest

    Private Const SetPath As String = "Icons\Talnotra.net\DriveIconChanger\"

    <Fact>
    Public Sub SaveThenLoadKeepsTheSlots()
        Directory.CreateDirectory(Path.Combine(Folder.FullName, CommonConsts.IconPlaceDriveIconChangeDirectiry))
        Dim history As New DriveIconHistory(Folder)
        history.UpdateForSetOrg("orig.ico,0")
        history.UpdateForSetNew("""" & SetPath & "a.ico,0""")
        Assert.True(history.Save())

        Dim second As New DriveIconHistory(Folder)
        second.UpdateForSetOrg(SetPath & "a.ico,0")
        second.UpdateForSetNew(SetPath & "b.ico,0")
        Assert.True(second.Save())

        Dim loaded As New DriveIconHistory(Folder)
        Assert.Equal({"", "orig.ico,0", history.orgDateTime}, {loaded.orgDisable, loaded.orgPathValue, loaded.orgDateTime})
        Assert.Equal({"", SetPath & "b.ico,0", second.curDateTime}, {loaded.curDisable, loaded.curPathValue, loaded.curDateTime})
        Assert.Equal({"", SetPath & "a.ico,0", history.curDateTime}, {loaded.old1Disable, loaded.old1PathValue, loaded.old1DateTime})
    End Sub

    <Fact>
    Public Sub RevertsMoveTheSlots()
        Dim history As New DriveIconHistory(Folder)
        history.UpdateForSetOrg("orig.ico,0")
        history.UpdateForSetNew("a.ico,0")
        history.UpdateForSetNew("b.ico,0")

        history.UpdateForRevertOld1()
        Assert.Equal({"a.ico,0", "b.ico,0"}, {history.curPathValue, history.old1PathValue})

        history.UpdateForRevertOrg()
        Assert.Equal({"orig.ico,0", "true", "true", "a.ico,0"}, {history.curPathValue, history.curDisable, history.orgDisable, history.old1PathValue})

        ' A reverted original is recorded again, but not when this program set it.
        history.UpdateForSetOrg(SetPath & "b.ico,0")
        Assert.Equal({"", ""}, {history.orgDisable, history.orgPathValue})
    End Sub

    <Fact>
    Public Sub IconPathReadsQuotesDriveAndIndex()
        Dim value As New DriveIconHistory.AutorunInfValue With {.IconPath = """E:\Icons\a.ico,12"""}
        Assert.Equal({"Icons\a.ico", "12"}, {value.RelativePath, value.IconIndex.ToString()})
        Assert.Equal("""Icons\a.ico,12""", value.IconPath)

        value.IconPath = "a,b.ico,-1"
        Assert.Equal({"a,b.ico,-1", "0"}, {value.RelativePath, value.IconIndex.ToString()})

        value.IconPath = ""
        Assert.Equal("", value.IconPath)
    End Sub

    <Fact>
    Public Sub IsThisApplicationSetPathOnlyMatchesRelativeIndexZero()
        Assert.True(DriveIconHistory.IsThisApplicationSetPath(SetPath.ToLower() & "x.ico,0"))
        Assert.False(DriveIconHistory.IsThisApplicationSetPath(SetPath & "x.ico,1"))
        Assert.False(DriveIconHistory.IsThisApplicationSetPath("E:\" & SetPath & "x.ico,0"))
    End Sub
End Class
