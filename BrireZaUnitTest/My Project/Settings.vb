Namespace My

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As New MySettings
    End Module

    Friend Class MySettings
        ''' <summary>
        ''' Read once, when the single Settings instance is built; later setting changes go unseen.
        ''' </summary>
        Public ReadOnly Property UserName As String = OBRIVIA.Config.AppSettings("UserName").Value
    End Class

End Namespace
