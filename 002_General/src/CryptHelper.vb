Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Class CryptHelper

    Dim crKey As String
    Dim IV(-1) As Byte
    Private mChiave As String = "".PadRight(8)
    Private mChiaveIV As String = ""
    Dim myKey As New cryptKey.cryKey

    Public Property Chiave() As String
        Get
            Return mChiave
        End Get
        Set(ByVal Value As String)
            mChiave = Value
        End Set
    End Property
    ''' <summary>
    ''' Chiave per il decrypt del vettore di inizializzazione
    ''' </summary>
    Public Property ChiaveIV() As String
        Get
            Return mChiaveIV
        End Get
        Set(ByVal Value As String)
            mChiaveIV = Value
            ScriviChiave()
        End Set
    End Property

    ''' <summary>
    ''' Ricostruisce il vettore di inizializzazione invertendo da destra a sinistra la chiave e prendendone i primi 8 caratteri, per rendere meno facilmente riconducibile il testo criptato,
    ''' ripetendo il test di inizializzazione (chiave di decrypt per il vettore) viene ricostruito lo stesso vettore di inizializzazione
    ''' </summary>
    Private Sub ScriviChiave()
        Dim chiaveVett As String = mChiaveIV
        If chiaveVett = "" Then
            chiaveVett = mChiave
        End If
        crKey = (chiaveVett).PadRight(8)
        Dim crKeyV As String = ""
        For nI As Integer = crKey.Length To 1 Step -1
            crKeyV &= crKey.Substring(nI - 1, 1)
        Next
        IV = System.Text.Encoding.UTF8.GetBytes(crKeyV.Substring(0, 8))
    End Sub

    ''' <summary>
    ''' cripta testo
    ''' </summary>
    Public Function EncryptText(ByVal strText As String) As String
        If crKey = "" Then
            Chiave = myKey.key()
            ScriviChiave()
        End If

        Return Encrypt(strText, crKey)
    End Function

    ''' <summary>
    ''' decripta testo
    ''' </summary>
    Public Function DecryptText(ByVal strText As String) As String
        If crKey = "" Then
            Chiave = myKey.key()
            ScriviChiave()
        End If
        Return Decrypt(strText, crKey)
    End Function
    ''' <summary>
    ''' cripta testo
    ''' </summary>
    Public Function EncryptText(ByVal strText As String, ByVal strKey As String) As String
        Chiave = strKey

        ScriviChiave()
        Return Encrypt(strText, crKey)
    End Function

    ''' <summary>
    ''' decripta testo
    ''' </summary>
    Public Function DecryptText(ByVal strText As String, ByVal strKey As String) As String
        Chiave = strKey
        ScriviChiave()
        Return Decrypt(strText, crKey)
    End Function

#Region "Funzioni Private"
    ''' <summary>
    ''' cripta il testo con la chiave
    ''' </summary>
    Private Function Encrypt(ByVal Testo As String, ByVal Key As String) As String
        Dim IV2(-1) As Byte


        Try
            IV2 = System.Text.Encoding.UTF8.GetBytes(Key.Substring(0, 8))
            Dim cryptProv As New DESCryptoServiceProvider
            Dim Data As Byte() = Encoding.UTF8.GetBytes(Testo)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, cryptProv.CreateEncryptor(IV2, IV), CryptoStreamMode.Write)
            cs.Write(Data, 0, Data.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' decripta il testo con la chiave
    ''' </summary>
    Private Function Decrypt(ByVal Testo As String, ByVal Key As String) As String
        Dim IV2(-1) As Byte
        Dim Datastr(Testo.Length) As Byte
        Try
            IV2 = System.Text.Encoding.UTF8.GetBytes(Key.Substring(0, 8))
            Dim cryptProv As New DESCryptoServiceProvider

            Datastr = Convert.FromBase64String(Testo)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, cryptProv.CreateDecryptor(IV2, IV), CryptoStreamMode.Write)
            cs.Write(Datastr, 0, Datastr.Length)
            cs.FlushFinalBlock()
            Return Encoding.UTF8.GetString(ms.ToArray)
        Catch ex As Exception

            Throw
        End Try
    End Function
#End Region

End Class
