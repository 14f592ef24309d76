''' <summary>
''' Tests IniFileApi on a temporary a.ini. A missing file, section or key reads as an empty value
''' without an error. Section and key names match in any case, and the spaces and one pair of quotes
''' around a value are stripped. Writes create the file and replace a value while keeping the key's
''' spelling. A new key is inserted after its section's last non-blank line, so a comment and a
''' blank line stay in place, and an unknown section is appended at the end. A write into a folder
''' that does not exist reports IsError.
''' </summary>
Public Class IniFileApiTests
    Inherits TempFolderTest

    <Fact>
    Public Sub ReadMatchesNamesInAnyCaseAndMissingReadsEmpty()
        Dim ini As New FileInfo(Path.Combine(Folder.FullName, "a.ini"))
        Assert.Equal(New IniFileApi.ResultReadIniFileValue(False, False, False, ""), IniFileApi.ReadIniFileValue(ini, "sect", "key"))

        File.WriteAllLines(ini.FullName, {"[Other]", "key=no", " [Sect] ", " KEY = ""v 1"" "})
        Assert.Equal(New IniFileApi.ResultReadIniFileValue(False, True, True, "v 1"), IniFileApi.ReadIniFileValue(ini, "sect", "key"))
        Assert.Equal(New IniFileApi.ResultReadIniFileValue(False, True, False, ""), IniFileApi.ReadIniFileValue(ini, "sect", "none"))
        Assert.Equal(New IniFileApi.ResultReadIniFileValue(False, True, False, ""), IniFileApi.ReadIniFileValue(ini, "none", "key"))
    End Sub

    <Fact>
    Public Sub WriteReplacesAddsOrAppendsAndKeepsOtherLines()
        Dim ini As New FileInfo(Path.Combine(Folder.FullName, "a.ini"))
        Assert.False(IniFileApi.WriteIniFileValue(ini, "s", "k", "1", False, False).IsError)
        File.AppendAllLines(ini.FullName, {"; note", "", "[T]", "j=1"})

        IniFileApi.WriteIniFileValue(ini, "S", "K", "2", False, False)
        IniFileApi.WriteIniFileValue(ini, "s", "j", "3", False, False)
        IniFileApi.WriteIniFileValue(ini, "u", "k", "4", False, False)
        Assert.Equal({"[s]", "k=2", "; note", "j=3", "", "[T]", "j=1", "[u]", "k=4"}, File.ReadAllLines(ini.FullName))
    End Sub

    <Fact>
    Public Sub WriteFailureIsAnError()
        Dim ini As New FileInfo(Path.Combine(Folder.FullName, "none", "a.ini"))
        Assert.True(IniFileApi.WriteIniFileValue(ini, "s", "k", "1", False, False).IsError)
    End Sub
End Class
