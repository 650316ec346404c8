Namespace My

    ''' <summary>
    ''' The user's settings that MainForm reads at load and writes on start, stop and close. They are
    ''' saved when the application shuts down with SaveMySettingsOnExit set.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly defaultInstance As MySettings = CType(Synchronized(New MySettings()), MySettings)
        Private Shared addedHandler As Boolean
        Private Shared ReadOnly addedHandlerLockObject As New Object()

        Private Shared Sub AutoSaveSettings(sender As Object, e As EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                SyncLock addedHandlerLockObject
                    If Not addedHandler Then
                        AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                        addedHandler = True
                    End If
                End SyncLock
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property WotInstallPath As String
            Get
                Return CType(Me("WotInstallPath"), String)
            End Get
            Set(value As String)
                Me("WotInstallPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public Property StartPoints As Integer
            Get
                Return CType(Me("StartPoints"), Integer)
            End Get
            Set(value As Integer)
                Me("StartPoints") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property StartRank As String
            Get
                Return CType(Me("StartRank"), String)
            End Get
            Set(value As String)
                Me("StartRank") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property StartDivision As String
            Get
                Return CType(Me("StartDivision"), String)
            End Get
            Set(value As String)
                Me("StartDivision") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings As Global.OnslaughtTracker.My.MySettings
            Get
                Return Global.OnslaughtTracker.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
