Namespace My

    ''' <summary>
    ''' My.Settings: the settings of MySettings.Designer.vb, kept per user.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Gives code under the My namespace read-only access to the shared settings object;
        ''' because the module name is hidden, callers write My.Settings.
        ''' </summary>
        Friend ReadOnly Property Settings() As Global.DP2010.MySettings
            Get
                ' Every read returns the same Default instance, so a change made through
                ' My.Settings is seen by each later reader.
                Return Global.DP2010.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
