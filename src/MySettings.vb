Imports System.Configuration

Namespace UDPRun
    ''' <summary>
    ''' The program's user settings
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Friend Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property ApplicationVersion As String
            Get
                Return CType(Me("ApplicationVersion"), String)
            End Get
            Set(value As String)
                Me("ApplicationVersion") = value
            End Set
        End Property

        <UserScopedSetting()>
        Public Property NextVersionCheckDate As Date
            Get
                Return CType(Me("NextVersionCheckDate"), Date)
            End Get
            Set(value As Date)
                Me("NextVersionCheckDate") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("False")>
        Public Property StartWithWindows As Boolean
            Get
                Return CType(Me("StartWithWindows"), Boolean)
            End Get
            Set(value As Boolean)
                Me("StartWithWindows") = value
            End Set
        End Property
    End Class
End Namespace
