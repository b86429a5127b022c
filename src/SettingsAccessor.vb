<DebuggerNonUserCode()>
<HideModuleName()>
Module SettingsAccessor
    ''' <summary>
    ''' UpgradeSettingsIfNeeded changes and saves values through separate calls to this.
    ''' </summary>
    Friend Function GetSettings() As UDPRun.MySettings
        Return UDPRun.MySettings.Default
    End Function
End Module
