Namespace My

    ''' <summary>The library's settings (it has none of its own yet).</summary>
    Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)
    End Class

End Namespace
