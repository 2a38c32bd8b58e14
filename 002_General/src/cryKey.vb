Namespace Global.cryptKey
    'Chiave predefinita di CryptHelper, letta dalla configurazione dell'applicazione (appSettings "cryptKey")
    Public Class cryKey

        Public Function key() As String
            Return System.Configuration.ConfigurationManager.AppSettings("cryptKey")
        End Function

    End Class
End Namespace
