Imports System.Data
Imports General
''' <summary>
''' Looks up rows of CRM_UTENTI by different keys. The table-returning methods rename the result to
''' Utente and return Nothing if anything throws, so callers must test for Nothing before reading
''' rows.
''' </summary>
Public Class Login
    Private GridSettings As ParamGriglie
    Private MyUtil As General.General

    ''' <summary>
    ''' Only this constructor sets MyUtil's connection string and database type. The other
    ''' constructor relies on the passed helper already being configured.
    ''' </summary>
    Public Sub New()
        GridSettings = New ParamGriglie
        MyUtil = New General.General(GridSettings)
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData
    End Sub

    Public Sub New(ByVal grdstt As ParamGriglie, ByVal util As General.General)
        GridSettings = grdstt
        MyUtil = util
    End Sub

    Public Function getDatiUtente(ByVal UserName As String, Passwd As String) As DataTable

        Dim Result As New DataTable
        Try
            ' The password is transformed by EncryptPassword and compared with USER_PASSWD, so
            ' that column must hold the same transformed form. Here the third argument is empty;
            ' getSIDUtente passes SessionID instead.
            Dim pwdEncrypted As String = MyUtil.EncryptPassword(Passwd, "Login.vb R.42", "")
            Result = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UTENTI WHERE (USER_LOGIN = '" & Replace(UserName, "'", "''") & "') AND (USER_PASSWD='" & pwdEncrypted & "') AND (USER_ATTIVO = 1)", "dtUser", "Login.vb r13", "WsSoapDranoBex", "")
            ' Renames the table from dtUser so callers find it as Utente.
            Result.TableName = "Utente"
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Function getDatiUtenteBySAMAccount(ByVal SAMAccount As String) As DataTable

        Dim Result As New DataTable
        Try
            ' Matches on the account name alone, with no password check, and only for active
            ' users.
            Result = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UTENTI WHERE (USER_SAMACCOUNT = '" & Replace(SAMAccount, "'", "''") & "') AND (USER_ATTIVO = 1)", "dtUser", "Login.vb r13", "WsSoapDranoBex", "")
            Result.TableName = "Utente"
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function getSIDUtente(ByVal UserName As String, Passwd As String, SessionID As String) As String

        Try
            ' SessionID is handed to EncryptPassword here, whereas getDatiUtente passes an empty
            ' string.
            Dim pwdEncrypted As String = MyUtil.EncryptPassword(Passwd, "Login.vb R.42", SessionID)
            Dim UserSID As String = MyUtil.QueryScalar(CommandType.Text, "SELECT USER_SID FROM CRM_UTENTI WHERE (USER_LOGIN = '" & Replace(UserName, "'", "''") & "') AND (USER_PASSWD = '" & pwdEncrypted & "') AND (USER_ATTIVO = 1)", "dtUser", "Login.vb r42", "WsSoapDranoBex")
            Return UserSID
        Catch ex As Exception
            ' A failure returns a fixed message in place of a SID, and both are strings, so
            ' callers cannot tell them apart by type.
            Return "UserName o Password non validi."
        End Try

    End Function

    Public Function getDatiUtenteBySID(ByVal UserSID As String) As DataTable
        Dim Result As New DataTable

        Try
            ' Unlike getUserIdBySID, there is no USER_ATTIVO filter, so inactive users are
            ' returned too.
            Result = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UTENTI WHERE (USER_SID = '" & Replace(UserSID, "'", "''") & "')", "dtUser", "Login.vb r55", "WsSoapDranoBex", "")
            Result.TableName = "Utente"
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getDatiUtenteByMailAndUsername(ByVal Mail As String, UserName As String) As DataTable
        Dim Result As New DataTable

        Try
            Result = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UTENTI WHERE (USER_LOGIN = '" & Replace(UserName, "'", "''") & "') AND (USER_ATTIVO = 1) AND USER_EMAIL = '" & Replace(Mail, "'", "''") & "'", "dtUser", "Login.vb r55", "WsSoapDranoBex", "")
            Result.TableName = "Utente"
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getDatiUtenteByNomeCognome(ByVal nomeCognome As String) As DataTable
        Dim Result As New DataTable
        ' Outer spaces are trimmed because the query compares against the names joined by exactly
        ' one space.
        nomeCognome = nomeCognome.Trim
        Try
            ' Either name order matches, e.g. input A B matches NOME A with COGNOME B, or NOME B
            ' with COGNOME A.
            Result = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UTENTI WHERE ((USER_NOME + ' ' + USER_COGNOME = '" & Replace(nomeCognome, "'", "''") & "') OR (USER_COGNOME + ' ' + USER_NOME = '" & Replace(nomeCognome, "'", "''") & "')) AND (USER_ATTIVO = 1)", "dtUser", "Login.vb r70", "WsSoapDranoBex", "")
            Result.TableName = "Utente"
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getUserIdBySID(ByVal UserSID As String) As Integer
        Dim Result As New DataTable
        Dim idUser As Integer

        Try
            Result = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UTENTI WHERE (USER_SID = '" & Replace(UserSID, "'", "''") & "') AND (USER_ATTIVO = 1)", "dtUser", "Login.vb r70", "WsSoapDranoBex", "")
            ' Takes USER_ID from the first matching row. No row, an inactive user or any exception
            ' all give 0, so 0 means no usable user was found.
            If Not Result Is Nothing AndAlso Result.Rows.Count > 0 Then
                idUser = CType(Result.Rows(0)("USER_ID"), Integer)
                Result.Dispose()
            Else
                idUser = 0
            End If
            Return idUser
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class
