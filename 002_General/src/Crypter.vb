Partial Public Class CryptHelper

    'Decripta il file dei parametri con lo schema di CryptHelper e la chiave data
    Public Class Crypter

        Public Shared Function DecryptString(ByVal base64 As String, ByVal key As String) As String
            Return New CryptHelper().DecryptText(base64, key)
        End Function

    End Class

End Class
