Imports System.IO
Imports System.Reflection
Imports System.Security.Principal

Module SystemHelpers
    Private Declare Function SetWindowPos Lib "user32" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    Friend LastMessage As String = String.Empty
    Friend IsEnabled As Boolean = True

    ''' <summary>
    ''' True when another process with the same name is running
    ''' </summary>
    Friend Function IsAlreadyRunning() As Boolean
        Dim result As Boolean = False
        Dim currentProcess As Process = Process.GetCurrentProcess()
        ' The current process counts too, so more than one match means another; any process with
        ' the same name counts, whatever its path or user.
        If Process.GetProcesses().Where(Function(p) p.ProcessName = currentProcess.ProcessName).Count() > 1 Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Upgrades the settings after a version change
    ''' </summary>
    Friend Sub UpgradeSettingsIfNeeded()
        Dim changed As Boolean = False
        Dim currentVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
        Dim versionText As String = currentVersion.ToString()
        ' Upgrade copies values from the previous version's settings; storing the new version
        ' afterwards makes it run once per version.
        If SettingsAccessor.GetSettings().ApplicationVersion <> currentVersion.ToString() Then
            SettingsAccessor.GetSettings().Upgrade()
            SettingsAccessor.GetSettings().ApplicationVersion = versionText
            changed = True
        End If
        ' An unset date is Date.MinValue; a year before today puts it in the past.
        If Date.Compare(SettingsAccessor.GetSettings().NextVersionCheckDate, Date.MinValue) = 0 OrElse Not IsDate(SettingsAccessor.GetSettings().NextVersionCheckDate) Then
            SettingsAccessor.GetSettings().NextVersionCheckDate = Today.AddYears(-1)
            changed = True
        End If
        ' Saving only on change avoids rewriting the settings file on every start.
        If changed Then
            SettingsAccessor.GetSettings().Save()
        End If
    End Sub

    ''' <summary>
    ''' Creates or removes the shortcut in the startup folder
    ''' </summary>
    Friend Sub ManageStartupShortcut(action As String)
        Dim appFolder As String
        Dim appPath As String
        Dim shortcutName As String
        Dim shortcutPath As String
        Dim startupFolder As String
        Try
            ' Paths come from the executable's folder, whatever the current directory.
            appFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            appPath = appFolder & ResourceLocator.bf(-1690288040)
            startupFolder = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            shortcutName = ResourceLocator.bf(-1690288042)
            shortcutPath = startupFolder & ResourceLocator.bf(-1690288007) & shortcutName
            ' With StartWithWindows on, an existing shortcut whose target already matches is kept
            ' and the method returns; otherwise the action becomes create.
            If action = ResourceLocator.bf(-1690286911) Then
                If SettingsAccessor.GetSettings().StartWithWindows Then
                    If File.Exists(shortcutPath) Then
                        Dim folder As Object = CallByName(CreateObject(ResourceLocator.bf(-1690288015), String.Empty), ResourceLocator.bf(-1690287719), CallType.Get, Environment.SpecialFolder.Startup)
                        Dim item As Object = CallByName(folder, ResourceLocator.bf(-1690287735), CallType.Get, shortcutName)
                        If CallByName(CallByName(item, ResourceLocator.bf(-1690287687), CallType.Get), ResourceLocator.bf(-1690287689), CallType.Get).ToString() = appPath & ResourceLocator.bf(-1690287712) Then
                            Return
                        End If
                        action = ResourceLocator.bf(-1690287651)
                    Else
                        action = ResourceLocator.bf(-1690287651)
                    End If
                End If
            End If
            ' Any existing shortcut is deleted first, so every action other than create leaves
            ' none; if creation then fails, it stays removed.
            If File.Exists(shortcutPath) Then
                File.Delete(shortcutPath)
            End If
            If action = ResourceLocator.bf(-1690287651) Then
                ' Creation errors are logged here and all others by the outer Try.
                Try
                    Dim shortcut As Object
                    Dim shell As Object = CreateObject(ResourceLocator.bf(-1690287657), String.Empty)
                    shortcut = CallByName(shell, ResourceLocator.bf(-1690287621), CallType.Get, startupFolder & ResourceLocator.bf(-1690287634))
                    CallByName(shortcut, ResourceLocator.bf(-1690287856), CallType.Set, appPath)
                    CallByName(shortcut, ResourceLocator.bf(-1690287869), CallType.Set, appFolder)
                    CallByName(shortcut, ResourceLocator.bf(-1690287832), CallType.Set, 4)
                    CallByName(shortcut, ResourceLocator.bf(-1690287782), CallType.Set, CallByName(shell, ResourceLocator.bf(-1690287793), CallType.Get, appPath & ResourceLocator.bf(-1690287764)))
                    CallByName(shortcut, ResourceLocator.bf(-1690287462), CallType.Method)
                    shortcut = Nothing
                    shell = Nothing
                Catch ex As Exception
                    LogError(ex.TargetSite.Name & "1788697292" & ex.Message)
                End Try
            End If
        Catch ex As Exception
            LogError(ex.TargetSite.Name & "1788697292" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a window above all others or releases it
    ''' </summary>
    Friend Sub SetAlwaysOnTop(hWnd As Long, onTop As Boolean)
        Dim insertAfter As Integer
        If onTop Then
            ' For SetWindowPos, -1 places the window above all non-topmost windows and keeps it
            ' there; -2 puts it back behind all topmost ones.
            insertAfter = -1
        Else
            insertAfter = -2
        End If
        ' Flags 3 keep the current size and position, so the zero coordinates are ignored.
        Dim flags As Integer = 3
        Try
            SetWindowPos(CInt(hWnd), insertAfter, 0, 0, 0, 0, flags)
        Catch ex As Exception
            LogError(ex.TargetSite.Name & "1788697292" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' True when the current user is an administrator
    ''' </summary>
    Friend Function IsAdministrator() As Boolean
        ' Checks the current token, so under UAC a non-elevated administrator gets False.
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Keeps the message and, while enabled, writes it to the application log as an error
    ''' </summary>
    Friend Sub LogError(message As String)
        LastMessage = message
        If IsEnabled Then
            GetLog().WriteEntry(message, TraceEventType.Error)
        End If
    End Sub
End Module
