Imports System.IO
Imports Xunit

Public Class SettingTests
    Public Sub New()
        ' Each test starts from a settings file that does not exist yet, in a new folder.
        GalsarenSetting.settingPath = Path.Combine(Media.NewFolder(), "Setting.json")
    End Sub

    <Fact>
    Public Sub FirstRead_SetsUpTheFileAndStillReturnsTheDefault()
        ' The first read returns the given default even though it creates the file, whose
        ' generated GUID the next line reads.
        Assert.Equal("0", GalsarenSetting.GetSetting("GUID", "0"))
        ' The GUID is four groups of five lowercase hex digits, joined by hyphens.
        Assert.Matches("^[0-9a-f]{5}(-[0-9a-f]{5}){3}$", GalsarenSetting.GetSetting("GUID"))
        Assert.Equal("300", GalsarenSetting.GetSetting("WPX"))
        Assert.Equal("300", GalsarenSetting.GetSetting("WPY"))
        Assert.Equal("1", GalsarenSetting.GetSetting("Run"))
    End Sub

    <Fact>
    Public Sub SavedKey_ReadsBackWhateverItsCasing()
        GalsarenSetting.SaveSetting("pvSelect", "3")
        ' Keys match whatever their casing, both when saving and when reading.
        Assert.Equal("3", GalsarenSetting.GetSetting("PVSELECT"))
        Assert.Equal("3", GalsarenSetting.GetSetting("pvselect", "2"))
    End Sub

    <Fact>
    Public Sub UnreadableFile_GivesTheDefault()
        ' The JSON lacks its closing brace, so it can't be read and the default comes back.
        File.WriteAllText(GalsarenSetting.settingPath, "{""PVSELECT"": 3")
        Assert.Equal("2", GalsarenSetting.GetSetting("pvSelect", "2"))
    End Sub
End Class
