Namespace My

    ''' <summary>
    ''' Lets project code write My.Settings, which returns the shared MySettings.Default instance.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.MileLor.My.MySettings
            Get
                Return Global.MileLor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
