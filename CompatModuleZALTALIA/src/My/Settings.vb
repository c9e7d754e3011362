Namespace My

    ''' <summary>
    '''   The project's settings class, read through My.Settings (LibAdmAdonix_connexion.vb); the project keeps no settings.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Friend Shared ReadOnly [Default] As New MySettings()
    End Class
End Namespace
