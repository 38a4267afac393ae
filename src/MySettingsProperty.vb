Namespace My

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming MySettingsProperty, and
    ''' DebuggerNonUserCode makes the debugger step over this code.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Dralefen.MySettings
            Get
                ' Every access returns MySettings.Default rather than creating a settings object.
                Return Global.Dralefen.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
