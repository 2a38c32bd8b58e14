' Exposes two JSON web operations of the WcfUXManager service that back the grid "views" screen.
' Both first resolve the caller from UserSID through WcfLogin.getDatiUtenteBySID and return
' Nothing when no user is found. GetGridACL looks up the grid by its menu name and reads the
' TabGriglieACL rows the caller may see for one category, serialized as a list of
' DrakeVisualizzazione. GetValoriProprietario builds the Proprietario choices the caller may
' assign, based on USER_ADMIN_TYPE and USER_SUPER. No state is shared between the two calls.
Imports System.Data.SqlClient
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports General.General
Imports Wcf_WsClasses.common.Drake
Imports Wcf_WsClasses.common.Drake.tables.Dizionario
Imports System.Data.common
Imports WebReportPrint.ReportUX
Imports General.ModCrystal
Imports TalvaVan.WcfUXManager
Imports general.Custom_WebReports
Imports Wcf_WsClasses
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class WcfUXManager
    Implements IWcfUXManager


#Region "User Experience"

    ''' <summary>
    ''' Recupera le viste impostate
    ''' </summary>
    ''' <param name="UserSID"></param>
    ''' <param name="Ambito"></param>
    ''' <param name="Categoria"></param>        
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebInvoke(UriTemplate:="/GetGridACL", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetGridACL(ByVal UserSID As String, ByVal Ambito As String, ByVal Categoria As String, ByVal Dominio As String) As String Implements IWcfUXManager.GetGridACL
        Dim objUtente As Wcf_WsClasses.Utente
        objUtente = WcfLogin.getDatiUtenteBySID(UserSID)

        If objUtente Is Nothing Then
            Return Nothing
        End If

        Dim esito As New List(Of DrakeVisualizzazione)

        Try
            Dim Sql As String
            ' Single quotes in Ambito are doubled so the value stays inside the SQL string
            ' literal; the result is read only for the grid Id.
            Sql = "SELECT * FROM TabGriglie WHERE MenuGriglia = '" & Replace(Ambito, "'", "''") & "'"
            Dim dt As DataTable
            dt = MyUtil.getDataTable(CommandType.Text, Sql, "DtAmbito", "WcfUtil.svc.vb r534", "", "")

            ' If no grid matches Ambito, Rows(0) throws and the Catch makes the method return
            ' Nothing.
            Dim idGriglia As String = dt.Rows(0)("Id").ToString
            Dim CategoriaSql As String = Replace(Categoria, "'", "''")

            ' AclUserDefault is 1 only when TabGriglieUtentiDefault has a row for this user, grid,
            ' ACL id and category, and 0 otherwise.
            Sql = "SELECT TabGriglieACL.*, CASE WHEN TabGriglieUtentiDefault.IdAcl IS NULL THEN 0 ELSE 1 END AS AclUserDefault,"
            Sql &= "CASE WHEN Proprietario = 3 THEN CRM_UTENTI.USER_NOME + ' ' + CRM_UTENTI.USER_COGNOME ELSE '' END AS NomeUtente, "
            Sql &= "CASE WHEN Proprietario = 3 THEN CRM_DOMINI.DOMINIO_DESCRIZ ELSE '' END AS DOMINIO_DESCRIZ, TabGriglieACL.grFiltro "
            ' The user join matches only when utenti holds exactly one id wrapped in pipes, e.g.
            ' "|42|". NomeUtente and DOMINIO_DESCRIZ are filled only for Proprietario = 3.
            Sql &= "FROM TabGriglieACL LEFT OUTER JOIN CRM_UTENTI ON TabGriglieACL.utenti = '|' + CAST(CRM_UTENTI.USER_ID AS VARCHAR) + '|' LEFT OUTER JOIN "
            Sql &= "CRM_DOMINI ON CRM_UTENTI.USER_DOMINIO = CRM_DOMINI.DOMINIO_ID LEFT OUTER JOIN "
            Sql &= "TabGriglieUtentiDefault ON TabGriglieUtentiDefault.IdUtente = CAST(" & objUtente.USER_ID.ToString & " AS VARCHAR) AND TabGriglieACL.idGriglia = TabGriglieUtentiDefault.IdGriglia AND "
            Sql &= "TabGriglieACL.id = TabGriglieUtentiDefault.IdAcl AND TabGriglieACL.Categoria = TabGriglieUtentiDefault.Categoria "
            ' SQL binds AND tighter than OR, so each line group up to its OR is one separate
            ' alternative. The first seven alternatives use the requested Categoria: Proprietario
            ' 1 for everyone, Proprietario 2 when utenti lists the caller's domain, Proprietario 3
            ' for a "DM" admin of the owner's domain or when utenti lists the caller's id,
            ' Standard rows marked "|ALLDOM|", and any row when USER_SUPER is 1.
            Sql &= "WHERE (TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '" & CategoriaSql & "') AND (TabGriglieACL.Proprietario = 1) OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '" & CategoriaSql & "') AND (TabGriglieACL.Proprietario = 2) AND "
            Sql &= "(TabGriglieACL.utenti LIKE '%|' + CAST(" & objUtente.USER_DOMINIO.ToString & " AS VARCHAR) + '|%') OR"
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '" & CategoriaSql & "') AND (TabGriglieACL.Proprietario = 3) AND (CRM_UTENTI.USER_DOMINIO = " & objUtente.USER_DOMINIO.ToString & ") AND "
            Sql &= "('" & objUtente.USER_ADMIN_TYPE & "' = 'DM') OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '" & CategoriaSql & "') AND (TabGriglieACL.Proprietario = 3) AND "
            Sql &= "(TabGriglieACL.utenti LIKE '%|' + CAST(" & objUtente.USER_ID.ToString & " AS VARCHAR) + '|%') OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '" & CategoriaSql & "') AND (TabGriglieACL.utenti LIKE '%|ALLDOM|%') AND (TabGriglieACL.Standard = 1) OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '" & CategoriaSql & "') AND (" & objUtente.USER_SUPER.ToString & "= 1) OR "

            ' The same seven alternatives are repeated for Categoria = '', so rows with an empty
            ' category are returned alongside those of the requested category.
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.Proprietario = 1) OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.Proprietario = 2) AND "
            Sql &= "(TabGriglieACL.utenti LIKE '%|' + CAST(" & objUtente.USER_DOMINIO.ToString & " AS VARCHAR) + '|%') OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.Proprietario = 3) AND (CRM_UTENTI.USER_DOMINIO = " & objUtente.USER_DOMINIO.ToString & ") AND "
            Sql &= "('" & objUtente.USER_ADMIN_TYPE & "' = 'DM') OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.Proprietario = 3) AND "
            Sql &= "(TabGriglieACL.utenti LIKE '%|' + CAST(" & objUtente.USER_ID.ToString & " AS VARCHAR) + '|%') OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.utenti LIKE '%|ALLDOM|%') AND (TabGriglieACL.Standard = 1) OR "
            Sql &= "(TabGriglieACL.idGriglia = " & idGriglia & ") AND (TabGriglieACL.Categoria = '') AND (" & objUtente.USER_SUPER.ToString & " = 1) "
            ' Standard rows come first, then higher Proprietario values, then rows by Descrizione.
            Sql &= "ORDER BY   TabGriglieACL.Standard DESC, TabGriglieACL.Proprietario DESC, TabGriglieACL.Descrizione"

            Dim dt2 As DataTable
            ' The user id is passed as the last argument only here, not in the grid lookup above.
            dt2 = MyUtil.getDataTable(CommandType.Text, Sql, "SchedaVisualizzazioni", "WcfUtil.svc.vb r345", "", CStr(objUtente.USER_ID))

            ' An empty result returns Nothing instead of an empty JSON array, so callers must
            ' handle both.
            If dt2 Is Nothing OrElse dt2.Rows.Count = 0 Then
                Return Nothing
            End If
            ' row is late bound as Object, so each column is read by name and assigned without
            ' explicit conversion.
            For Each row In dt2.Rows
                Dim gestElimina As New DrakeVisualizzazione
                ' Every DBNull column is replaced with an empty string before being assigned to
                ' the matching DrakeVisualizzazione member.
                gestElimina.id = If(Not IsDBNull(row("id")), row("id"), "")
                gestElimina.idGriglia = If(Not IsDBNull(row("idGriglia")), row("idGriglia"), "")
                gestElimina.Categoria = If(Not IsDBNull(row("Categoria")), row("Categoria"), "")
                gestElimina.Descrizione = If(Not IsDBNull(row("Descrizione")), row("Descrizione"), "")
                gestElimina.utenti = If(Not IsDBNull(row("utenti")), row("utenti"), "")
                gestElimina.Standard = If(Not IsDBNull(row("Standard")), row("Standard"), "")


                gestElimina.grInsert = If(Not IsDBNull(row("grInsert")), row("grInsert"), "")
                gestElimina.grEdit = If(Not IsDBNull(row("grEdit")), row("grEdit"), "")
                gestElimina.grDelete = If(Not IsDBNull(row("grDelete")), row("grDelete"), "")
                gestElimina.grCestino = If(Not IsDBNull(row("grCestino")), row("grCestino"), "")
                gestElimina.grEsporta = If(Not IsDBNull(row("grEsporta")), row("grEsporta"), "")
                gestElimina.grReport = If(Not IsDBNull(row("grReport")), row("grReport"), "")
                gestElimina.grMenu = If(Not IsDBNull(row("grMenu")), row("grMenu"), "")
                gestElimina.grFiltro = If(Not IsDBNull(row("grFiltro")), row("grFiltro"), "")
                gestElimina.Proprietario = If(Not IsDBNull(row("Proprietario")), row("Proprietario"), "")
                gestElimina.idDomini = If(Not IsDBNull(row("idDomini")), row("idDomini"), "")
                gestElimina.idUtente = If(Not IsDBNull(row("idUtente")), row("idUtente"), "")
                gestElimina.CRM_DOMINIO = If(Not IsDBNull(row("CRM_DOMINIO")), row("CRM_DOMINIO"), "")
                gestElimina.grPrint = If(Not IsDBNull(row("grPrint")), row("grPrint"), "")
                gestElimina.AclUserDefault = If(Not IsDBNull(row("AclUserDefault")), row("AclUserDefault"), "")
                gestElimina.NomeUtente = If(Not IsDBNull(row("NomeUtente")), row("NomeUtente"), "")
                gestElimina.DOMINIO_DESCRIZ = If(Not IsDBNull(row("DOMINIO_DESCRIZ")), row("DOMINIO_DESCRIZ"), "")

                esito.Add(gestElimina)
            Next
            Dim Result As String
            ' Produces a JSON array with one object per ACL row, in the ORDER BY sequence of the
            ' query.
            Result = JsonConvert.SerializeObject(esito)
            Return Result

        Catch ex As Exception

            ' Any failure, including a missing grid or a query error, is reported to the caller
            ' only as Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista dei possibili valori per il proprietario per la gestione viste
    ''' </summary>
    ''' <param name="UserSID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebInvoke(UriTemplate:="/GetValoriProprietario", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetValoriProprietario(ByVal UserSID As String) As String Implements IWcfUXManager.GetValoriProprietario
        ' Resolves the caller the same way as GetGridACL; an unknown SID yields Nothing.
        Dim objUtente As Wcf_WsClasses.Utente
        objUtente = WcfLogin.getDatiUtenteBySID(UserSID)

        If objUtente Is Nothing Then
            Return Nothing
        End If
        Dim result As New List(Of DrakeOwner)

        ' The three branches cover every combination of the two flags, so the list always has at
        ' least one entry. A user who is both "DM" and USER_SUPER = 1 falls through to the last
        ' branch.
        If objUtente.USER_ADMIN_TYPE <> "DM" And objUtente.USER_SUPER <> 1 Then

            ' A caller who is neither "DM" nor super gets only valore "3" with text "Privata".
            Dim LocProprietario As New DrakeOwner
            LocProprietario.valore = "3"
            LocProprietario.testo = "Privata"
            LocProprietario.ordine = "1"

            result.Add(LocProprietario)

        ElseIf objUtente.USER_ADMIN_TYPE = "DM" And objUtente.USER_SUPER <> 1 Then

            ' A "DM" caller who is not super gets valore "2" ("Dominio") and "3" ("Privata"). They
            ' are added out of order; the sort below fixes the sequence.
            Dim LocProprietario2 As New DrakeOwner
            LocProprietario2.valore = "2"
            LocProprietario2.testo = "Dominio"
            LocProprietario2.ordine = "2"

            Dim LocProprietario1 As New DrakeOwner
            LocProprietario1.valore = "3"
            LocProprietario1.testo = "Privata"
            LocProprietario1.ordine = "1"
            result.Add(LocProprietario2)
            result.Add(LocProprietario1)

        ElseIf objUtente.USER_SUPER = 1 Then

            ' A super user gets all three values, including "1" ("Pubblica").
            Dim LocProprietario3 As New DrakeOwner
            LocProprietario3.valore = "1"
            LocProprietario3.testo = "Pubblica"
            LocProprietario3.ordine = "3"

            Dim LocProprietario2 As New DrakeOwner
            LocProprietario2.valore = "2"
            LocProprietario2.testo = "Dominio"
            LocProprietario2.ordine = "2"

            Dim LocProprietario1 As New DrakeOwner
            LocProprietario1.valore = "3"
            LocProprietario1.testo = "Privata"
            LocProprietario1.ordine = "1"
            result.Add(LocProprietario2)
            result.Add(LocProprietario3)
            result.Add(LocProprietario1)

        End If

        ' Entries are sorted by ordine parsed as an integer, so the JSON always lists Privata (1),
        ' then Dominio (2), then Pubblica (3). For a "DM" caller the order becomes [Privata,
        ' Dominio], even though Dominio was added first.
        Dim esito As String = JsonConvert.SerializeObject(result.OrderBy(Function(x) Int32.Parse(x.ordine)))
        Return esito

    End Function


#End Region
End Class
