Namespace My

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming this module.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.LanteRen.MySettings
            Get
                ' Every caller gets the shared default MySettings instance, so all reads and
                ' writes see one settings object.
                Return Global.LanteRen.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
