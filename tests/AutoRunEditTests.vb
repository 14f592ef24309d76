''' <summary>
''' Tests AutoRunEdit on a fresh temporary folder that stands as a fixed drive root. They check that
''' a path makes the instance ready and that an empty path does not, and that a not-ready instance
''' reads empty values and refuses to write. They show that both SetIconToAutoRunInf overloads
''' change only the icon key in the autorun section, keep every other line and section, and store
''' the value drive-relative and quoted, while the overload with no argument returns False and
''' changes nothing. They also check that HideAutoRunInf leaves the attributes of an existing file
''' alone, and cover writing through the helper and a refresh-only helper run that leaves
''' autorun.inf unchanged.
''' </summary>
Public Class AutoRunEditTests
    Inherits TempFolderTest

    <Fact>
    Public Sub InitializeOnFolderMakesItReadyAndEmptyPathDoesNot()
        Dim edit As New AutoRunEdit(Folder.FullName)
        Assert.True(edit.IsReady)
        Assert.Equal(Folder.FullName, edit.DriveRootPath)
        Assert.Equal(AutoRunInf, edit.AutoRunInfPath)
        Assert.Equal(DriveType.Fixed, edit.DriveType)

        edit.Initialize("")
        Assert.False(edit.IsReady)
        Assert.Equal("", edit.AutoRunInfPath)
    End Sub

    <Fact>
    Public Sub NotReadyTouchesNoFile()
        Dim edit As New AutoRunEdit()
        Assert.Equal(New IniFileApi.ResultReadIniFileValue(False, False, False, ""), edit.GetIconFromAutoRunInf())
        Assert.False(edit.SetIconToAutoRunInf(New DriveIconHistory.AutorunInfValue With {.IconPath = "a.ico"}))
        Assert.False(edit.HideAutoRunInf(False))
    End Sub

    <Fact>
    Public Sub SetIconWritesBothOverloadsAndKeepsOtherLines()
        File.WriteAllLines(AutoRunInf, {"[AutoRun]", "label=Mine", "", "[Other]", "icon=x"})
        Dim edit As New AutoRunEdit(Folder)

        Dim icon As New FileInfo(Path.Combine(Folder.FullName, "a.ico"))
        Assert.True(edit.SetIconToAutoRunInf(icon))
        Assert.Equal(icon.FullName & ",0", edit.GetIconFromAutoRunInf().Value)

        Assert.True(edit.SetIconToAutoRunInf(New DriveIconHistory.AutorunInfValue With {.IconPath = "E:\Icons\b.ico,2"}))
        Assert.Equal("Icons\b.ico,2", edit.GetIconFromAutoRunInf().Value)
        Assert.Equal({"[AutoRun]", "label=Mine", "icon=""Icons\b.ico,2""", "", "[Other]", "icon=x"}, File.ReadAllLines(AutoRunInf))

        Assert.False(edit.SetIconToAutoRunInf())
        Assert.Equal("Icons\b.ico,2", edit.GetIconFromAutoRunInf().Value)
    End Sub

    <Fact>
    Public Sub HideAutoRunInfSkipsAnExistingFile()
        Dim edit As New AutoRunEdit(Folder)
        edit.SetIconToAutoRunInf(New DriveIconHistory.AutorunInfValue With {.IconPath = "a.ico"})
        Assert.True(edit.HideAutoRunInf())

        ' Mono keeps no Hidden attribute, so this last check tells only on Windows.
        File.SetAttributes(AutoRunInf, FileAttributes.Normal)
        edit.SetIconToAutoRunInf(New DriveIconHistory.AutorunInfValue With {.IconPath = "b.ico"})
        Assert.True(edit.HideAutoRunInf())
        Assert.Equal(FileAttributes.Normal, File.GetAttributes(AutoRunInf))
    End Sub

    <Fact>
    Public Sub HelperProgramWritesTheIcon()
        Dim edit As New AutoRunEdit(Folder)
        Assert.True(edit.SetIconToAutoRunInfOnSuperUser("E:\Icons\Talnotra.net\DriveIconChanger\a.ico,0"))
        Assert.Equal("Icons\Talnotra.net\DriveIconChanger\a.ico,0", edit.GetIconFromAutoRunInf().Value)
    End Sub

    <Fact>
    Public Sub HelperProgramRefreshLeavesAutoRunInf()
        File.WriteAllText(AutoRunInf, "[autorun]" & vbCrLf & "icon=a.ico" & vbCrLf)
        Assert.True(New AutoRunEdit(Folder).RefreshExplererOnSuperUser())
        Assert.Equal("[autorun]" & vbCrLf & "icon=a.ico" & vbCrLf, File.ReadAllText(AutoRunInf))
    End Sub
End Class
