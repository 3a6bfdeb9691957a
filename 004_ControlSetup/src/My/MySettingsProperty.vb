Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.ControlSetup.My.MySettings
            Get
                ' Always gives the shared default instance, so every use of My.Settings reads and
                ' writes the same object.
                Return Global.ControlSetup.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
