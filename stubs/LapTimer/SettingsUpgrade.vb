' Stand-in for ApplicationSettingsBase.Upgrade as My.Settings calls it. Mono's settings provider
' answers Upgrade by saving every setting of the program as an empty value, so the first start
' would leave lapMax and the others blank. No earlier version of this program keeps settings on
' this machine, so there is nothing to bring over: the saved values are read again.
Namespace My
    Partial Friend NotInheritable Class MySettings
        Public Shadows Sub Upgrade()
            Me.Reload()
        End Sub
    End Class
End Namespace
