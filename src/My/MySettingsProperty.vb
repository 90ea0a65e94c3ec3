Namespace My

    ''' <summary>
    ''' Lets callers write My.Settings without naming this module.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.TELRIREL.My.MySettings
            Get
                ' Each call returns the same shared Default instance.
                Return Global.TELRIREL.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
