' Declares the WCF contract for user lookup, sign-in, password management, one-time-password steps
' and self sign-up. User data comes back as Utente or UtenteWeb objects, or as a String in the
' Json variant. The identity argument varies by operation: UserName, SAMAccount or UserSid, and
' SignUp takes none of them.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web.Configuration
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.ServiceModel.Description
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports Wcf_WsClasses

<ServiceContract()>
    Public Interface IWcfLogin
    ''''<summary>
    ''''Restituisce la versione corrente dell'assembly
    ''''</summary>
    ''''<returns></returns>
    <OperationContract()>
    Function getVersion() As String

        ''' <summary>
        ''' getSIDUtente takes the same two credentials as getDatiUtente plus a SessionID, and
        ''' returns a String instead of a Utente.
        ''' </summary>
        <OperationContract()>
        Function getDatiUtente(ByVal UserName As String, ByVal Passwd As String) As Utente

        <OperationContract()>
        Function getDatiUtenteBySAMAccount(SAMAccount As String) As Utente
        <OperationContract()>
        Function getDatiUtenteBySAMAccountJson(SAMAccount As String) As String
        <OperationContract()>
        Function getDatiUtenteBySID(ByVal UserSID As String) As Utente
        <OperationContract()>
    Function getDatiUtenteWeb(ByVal UserSID As String) As UtenteWeb

        <OperationContract()>
        Function getSIDUtente(ByVal UserName As String, ByVal Passwd As String, ByVal SessionID As String) As String
        <OperationContract()>
        Function CreatePassword(ByVal UserSID As String, ByVal Str1 As String, ByVal Str2 As String, ByVal NumCiclo As Integer, ByVal NumCharPsw As Integer) As String
        <OperationContract()>
        Function UpdateUserPassword(UserSid As String, OldPass As String, NewPass As String) As String
        <OperationContract()>
        Function ResetUserPassword(UserSid As String, Mail As String) As String
        ''' <summary>
        ''' OtpMode is a free string shared by ResetUserPasswordByName, LogAccess, ValidateOtp,
        ''' RegisterTotp and VerifyOtp, so its accepted values must match across these calls.
        ''' </summary>
        <OperationContract()>
        Function ResetUserPasswordByName(UserName As String, Mail As String, Otp As String, OtpMode As String) As String
        <OperationContract()>
        Function LogAccess(UserSid As String, UserName As String, OtpMode As String, IpAddress As String) As String
        <OperationContract()>
        Function ValidateOtp(UserSid As String, UserName As String, Otp As String, OtpMode As String) As String
        ''' <summary>
        ''' SignUp carries thirteen parameters, and Attivo is the only one that is not a String.
        ''' </summary>
        <OperationContract()>
        Function SignUp(Nome As String, Cognome As String, Email As String, Cellulare As String, Password As String, Attivo As Boolean,
                        PartitaIva As String, CodFiscale As String, RagioneSociale As String, Indirizzo As String, Cap As String, Citta As String, Provincia As String) As String
        <OperationContract()>
        Function RegisterTotp(OtpMode As String, UserSid As String, Username As String) As String
        <OperationContract()>
        Function VerifyOtp(OtpMode As String, UserSid As String, FactorSid As String, Otp As String) As String
    End Interface
