' Exposes the shared MySettings.Default instance as My.Settings, so callers reach application
' settings without naming the class.
Namespace My

    <Microsoft.VisualBasic.HideModuleName(), System.Diagnostics.DebuggerNonUserCode()>
    Friend Module MySettingsProperty

        <System.ComponentModel.Design.HelpKeyword("My.Settings")>
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property

    End Module

End Namespace
