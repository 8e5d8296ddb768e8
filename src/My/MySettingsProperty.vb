Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Through HideModuleName, callers write My.Settings, and each read returns whatever
        ''' MySettings.Default holds at that moment.
        ''' </summary>
        Friend ReadOnly Property Settings() As Global.SendMailX.My.MySettings
            Get
                Return Global.SendMailX.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
