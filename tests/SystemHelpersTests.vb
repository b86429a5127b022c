Imports Xunit

Public Class SystemHelpersTests
    <Fact>
    Public Sub UpgradeSettingsStoresVersionAndCheckDate()
        Dim settings As UDPRun.MySettings = SettingsAccessor.GetSettings()
        settings.ApplicationVersion = String.Empty
        settings.NextVersionCheckDate = Date.MinValue
        settings.Save()
        SystemHelpers.UpgradeSettingsIfNeeded()
        Assert.Equal(GetType(UDPRun.MySettings).Assembly.GetName().Version.ToString(), settings.ApplicationVersion)
        Assert.Equal(Today.AddYears(-1), settings.NextVersionCheckDate)
    End Sub
End Class
