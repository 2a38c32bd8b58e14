'The rule every job's settings rest on: Params/<Cliente>/<Server>/Config.txt is the settings JSON
'encrypted by CryptHelper with General_KeyCrypt, and ParamGriglie reads it through Crypter.DecryptString.
Public Class CryptTests

    <Fact>
    Public Sub ParamsFileRoundTrip()
        Dim json As String = "{""DataConn"":""Data Source=127.0.0.1,1433;"",""Cliente"":""Demo""}"
        Dim cipher As String = New General.CryptHelper().EncryptText(json, "UnaChiaveDiProva")
        Assert.NotEqual(json, cipher)
        Assert.Equal(json, General.CryptHelper.Crypter.DecryptString(cipher, "UnaChiaveDiProva"))
    End Sub

    <Fact>
    Public Sub ParamsFileWithWrongKeyIsNotRead()
        Dim json As String = "{""Cliente"":""Demo""}"
        Dim cipher As String = New General.CryptHelper().EncryptText(json, "UnaChiaveDiProva")
        Assert.Throws(Of Security.Cryptography.CryptographicException)(Function() General.CryptHelper.Crypter.DecryptString(cipher, "AltraChiave"))
    End Sub

End Class
