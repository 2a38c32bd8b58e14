' Two JSON POST service operations resolve the caller from a session SID and answer with
' serialized lists. GetGridACL finds a grid row in TabGriglie by its menu name, then queries
' TabGriglieACL for the views the caller may see. It maps each row to a DrakeVisualizzazione.
' GetValoriProprietario returns the ownership levels the caller may pick, using the same role
' rules. Proprietario 1, 2 and 3 are granted by USER_SUPER = 1, USER_ADMIN_TYPE "DM" and any user
' respectively. Both operations return Nothing when the SID resolves to no user.
Imports System.ServiceModel.Activation
Imports System.Xml.Serialization
Imports System.ServiceModel.Channels
Imports System.Web
Imports Newtonsoft
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports TalvaVan.General
Imports System.ServiceModel.Web
Imports System.Data.SqlClient
Imports Wcf_WsClasses
Imports System.ServiceModel
Imports Microsoft.Web.Administration
Imports Microsoft.Win32
Imports WebReportPrint.CRM_CLS


Partial Public Class WcfUtil
    Implements IWcfUtil

    ''' <summary>
    ''' With the Wrapped body style, the JSON request object carries properties named like the
    ''' parameters. The result is a JSON array string, or Nothing when the user is unknown, no view
    ''' matches, or any step throws.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetGridACL", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetGridACL(UserSID As String, Ambito As String, Categoria As String, Dominio As String) As String Implements IWcfUtil.GetGridACL


        ' ----------------------------------------
        ' prelevo l'utente
        ' ----------------------------------------
        Dim cntrUs As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        ' An unknown SID is not reported as an error; the caller just gets Nothing.
        If cntrUs Is Nothing Then
            Return Nothing
        End If


        Dim ListDrakeVisualizzazione As New List(Of DrakeVisualizzazione)

        Try
            Dim Str As String

            Dim DtAmbito As DataTable

            ' Single quotes in Ambito are doubled so the value stays inside the SQL string
            ' literal.
            Str = "SELECT * FROM TabGriglie WHERE MenuGriglia = '" & Replace(Ambito, "'", "''") & "'"

            DtAmbito = MyUtil.getDataTable(CommandType.Text, Str, "DtAmbito", "WcfUtil.svc.vb r534", "", "")

            ' Only the first matching grid is used. If no grid has this MenuGriglia, Rows(0)
            ' throws and the Catch below turns that into Nothing.
            Dim idGriglia = DtAmbito.Rows(0)("Id").ToString

            ' The quoted category literal is built once and reused in each category-specific
            ' alternative of the WHERE clause.
            Dim CategoriaSql As String = "'" & Replace(Categoria, "'", "''") & "'"


            ' in tabella TabGriglieUtentiDefault eseite "IdUtente" dell id del'utente 
            ' e l'Id della vista se selezoinata come default ( c'è un solo record , solo qulla selezionata )

            Str = "SELECT TabGriglieACL.*, CASE WHEN TabGriglieUtentiDefault.IdAcl IS NULL THEN 0 ELSE 1 END AS AclUserDefault,"
            ' The owner's name and domain description are only filled for private views
            ' (Proprietario 3); other rows get empty strings.
            Str &= "CASE WHEN Proprietario = 3 THEN CRM_UTENTI.USER_NOME + ' ' + CRM_UTENTI.USER_COGNOME ELSE '' END AS NomeUtente, "
            Str &= "CASE WHEN Proprietario = 3 THEN CRM_DOMINI.DOMINIO_DESCRIZ ELSE '' END AS DOMINIO_DESCRIZ, TabGriglieACL.grFiltro "

            ' utenti holds pipe-delimited ids, so this join finds a user only when the field holds
            ' exactly one id, e.g. "|42|".
            Str &= "FROM TabGriglieACL LEFT OUTER JOIN CRM_UTENTI ON TabGriglieACL.utenti = '|' + CAST(CRM_UTENTI.USER_ID AS VARCHAR) + '|' LEFT OUTER JOIN "
            Str &= "CRM_DOMINI ON CRM_UTENTI.USER_DOMINIO = CRM_DOMINI.DOMINIO_ID LEFT OUTER JOIN "
            ' This left join finds the caller's saved default for this grid, ACL and category;
            ' AclUserDefault becomes 1 on a match, 0 otherwise.
            Str &= "TabGriglieUtentiDefault ON TabGriglieUtentiDefault.IdUtente = CAST(" & cntrUs.USER_ID.ToString() & " AS VARCHAR) AND TabGriglieACL.idGriglia = TabGriglieUtentiDefault.IdGriglia AND "
            Str &= "TabGriglieACL.id = TabGriglieUtentiDefault.IdAcl AND TabGriglieACL.Categoria = TabGriglieUtentiDefault.Categoria "

            ' AND binds tighter than OR, so each line or line pair is one alternative. The first
            ' six alternatives use the requested category. The last six repeat them for rows with
            ' an empty Categoria, so general views appear next to category ones. Public views
            ' (Proprietario 1) match every caller.
            Str += "WHERE (TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = " + CategoriaSql + ") AND (TabGriglieACL.Proprietario = 1) OR "
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = " + CategoriaSql + ") AND (TabGriglieACL.Proprietario = 2) AND "
            ' Domain views match when the caller's domain id is in utenti: domain 5 matches
            ' "|3|5|" but not "|15|", because the pipes bound each id.
            Str &= "(TabGriglieACL.utenti LIKE '%|' + CAST(" & cntrUs.USER_DOMINIO.ToString() & " AS VARCHAR) + '|%') OR"
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = " + CategoriaSql + ") AND (TabGriglieACL.Proprietario = 3) AND (CRM_UTENTI.USER_DOMINIO = " + cntrUs.USER_DOMINIO.ToString() + ") AND "
            ' The admin type becomes a literal, so this compares two constants; it is true only
            ' for a DM caller. That lets domain admins see private views of users in their domain.
            Str &= "('" & Replace(cntrUs.USER_ADMIN_TYPE, "'", "''") & "' = 'DM') OR "
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = " + CategoriaSql + ") AND (TabGriglieACL.Proprietario = 3) AND "
            Str &= "(TabGriglieACL.utenti LIKE '%|' + CAST(" & cntrUs.USER_ID.ToString() & " AS VARCHAR) + '|%') OR "

            ' Standard views whose utenti contains ALLDOM are shown to every caller.
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = " + CategoriaSql + ") AND (TabGriglieACL.utenti LIKE '%|ALLDOM|%') AND (TabGriglieACL.Standard = 1) OR "
            ' When the caller's USER_SUPER is 1, this is "1= 1" and every view of the grid and
            ' category matches.
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = " + CategoriaSql + ") AND (" + cntrUs.USER_SUPER.ToString() + "= 1) OR "

            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.Proprietario = 1) OR "
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.Proprietario = 2) AND "
            Str &= "(TabGriglieACL.utenti LIKE '%|' + CAST(" & cntrUs.USER_DOMINIO.ToString() & " AS VARCHAR) + '|%') OR "
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.Proprietario = 3) AND (CRM_UTENTI.USER_DOMINIO = " + cntrUs.USER_DOMINIO.ToString() + ") AND "
            Str &= "('" & Replace(cntrUs.USER_ADMIN_TYPE, "'", "''") & "' = 'DM') OR "
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.Proprietario = 3) AND "
            Str &= "(TabGriglieACL.utenti LIKE '%|' + CAST(" & cntrUs.USER_ID.ToString() & " AS VARCHAR) + '|%') OR "
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = '') AND (TabGriglieACL.utenti LIKE '%|ALLDOM|%') AND (TabGriglieACL.Standard = 1) OR "
            Str += "(TabGriglieACL.idGriglia = " + idGriglia + ") AND (TabGriglieACL.Categoria = '') AND (" + cntrUs.USER_SUPER.ToString() + " = 1) "

            ' Standard views come first, then private (3), domain (2) and public (1), then by
            ' description.
            Str &= "ORDER BY   TabGriglieACL.Standard DESC, TabGriglieACL.Proprietario DESC, TabGriglieACL.Descrizione"

            Dim SchedaVisualizzazioni As DataTable = MyUtil.getDataTable(CommandType.Text, Str, "SchedaVisualizzazioni", "WcfUtil.svc.vb r345", "", cntrUs.USER_ID)

            ' An empty result gives Nothing rather than an empty JSON array.
            If SchedaVisualizzazioni Is Nothing OrElse SchedaVisualizzazioni.Rows.Count = 0 Then
                Return Nothing
            End If

            For Each row In SchedaVisualizzazioni.Rows
                Dim DrakeVisualizzazione As New DrakeVisualizzazione()

                ' Each NULL column becomes an empty string. A column name missing from the result
                ' set throws, and the Catch turns that into Nothing.
                DrakeVisualizzazione.id = If(Not IsDBNull(row("id")), row("id"), "")
                DrakeVisualizzazione.idGriglia = If(Not IsDBNull(row("idGriglia")), row("idGriglia"), "")
                DrakeVisualizzazione.Categoria = If(Not IsDBNull(row("Categoria")), row("Categoria"), "")
                DrakeVisualizzazione.Descrizione = If(Not IsDBNull(row("Descrizione")), row("Descrizione"), "")
                DrakeVisualizzazione.utenti = If(Not IsDBNull(row("utenti")), row("utenti"), "")
                DrakeVisualizzazione.Standard = If(Not IsDBNull(row("Standard")), row("Standard"), "")
                DrakeVisualizzazione.grInsert = If(Not IsDBNull(row("grInsert")), row("grInsert"), "")
                DrakeVisualizzazione.grEdit = If(Not IsDBNull(row("grEdit")), row("grEdit"), "")
                DrakeVisualizzazione.grDelete = If(Not IsDBNull(row("grDelete")), row("grDelete"), "")
                DrakeVisualizzazione.grCestino = If(Not IsDBNull(row("grCestino")), row("grCestino"), "")
                DrakeVisualizzazione.grEsporta = If(Not IsDBNull(row("grEsporta")), row("grEsporta"), "")
                DrakeVisualizzazione.grReport = If(Not IsDBNull(row("grReport")), row("grReport"), "")
                DrakeVisualizzazione.grMenu = If(Not IsDBNull(row("grMenu")), row("grMenu"), "")
                DrakeVisualizzazione.grFiltro = If(Not IsDBNull(row("grFiltro")), row("grFiltro"), "")
                DrakeVisualizzazione.Proprietario = If(Not IsDBNull(row("Proprietario")), row("Proprietario"), "")
                DrakeVisualizzazione.idDomini = If(Not IsDBNull(row("idDomini")), row("idDomini"), "")
                DrakeVisualizzazione.idUtente = If(Not IsDBNull(row("idUtente")), row("idUtente"), "")
                DrakeVisualizzazione.CRM_DOMINIO = If(Not IsDBNull(row("CRM_DOMINIO")), row("CRM_DOMINIO"), "")
                DrakeVisualizzazione.grPrint = If(Not IsDBNull(row("grPrint")), row("grPrint"), "")
                ' The CASE expression makes AclUserDefault 0 or 1, never NULL.
                DrakeVisualizzazione.AclUserDefault = If(Not IsDBNull(row("AclUserDefault")), row("AclUserDefault"), "")
                DrakeVisualizzazione.NomeUtente = If(Not IsDBNull(row("NomeUtente")), row("NomeUtente"), "")
                DrakeVisualizzazione.DOMINIO_DESCRIZ = If(Not IsDBNull(row("DOMINIO_DESCRIZ")), row("DOMINIO_DESCRIZ"), "")

                ListDrakeVisualizzazione.Add(DrakeVisualizzazione)
            Next


            ' The list keeps the query's ORDER BY order.
            Return JsonConvert.SerializeObject(ListDrakeVisualizzazione)

        Catch ex As Exception

            ' Every failure is swallowed, so callers cannot tell a query error from an unknown
            ' user.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the Proprietario values the caller may assign, as objects with valore, testo and
    ''' ordine.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetValoriProprietario", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetValoriProprietario(UserSID As String) As String Implements IWcfUtil.GetValoriProprietario

        Dim cntrUs As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If cntrUs Is Nothing Then
            Return Nothing
        End If
        ' utente sconosciuto

        Dim DrakeOwner As New List(Of DrakeOwner)

        ' Three exclusive branches: ordinary user, DM who is not super, and super user. A super
        ' user takes the last branch whatever the admin type.
        If Not cntrUs.USER_ADMIN_TYPE = "DM" And Not cntrUs.USER_SUPER = 1 Then

            'Privata
            Dim OwnerUse As New DrakeOwner With {.valore = "3", .testo = "Privata", .ordine = "1"}
            ' Ordinary users may only create private views (3).
            DrakeOwner.Add(OwnerUse)

        ElseIf cntrUs.USER_ADMIN_TYPE = "DM" And Not cntrUs.USER_SUPER = 1 Then

            'Dominio
            Dim OwnerDom As New DrakeOwner With {.valore = "2", .testo = "Dominio", .ordine = "2"}
            ' Domain admins may create domain (2) and private (3) views.
            DrakeOwner.Add(OwnerDom)

            'Privata
            Dim OwnerUse As New DrakeOwner With {.valore = "3", .testo = "Privata", .ordine = "1"}
            DrakeOwner.Add(OwnerUse)

        ElseIf cntrUs.USER_SUPER = 1 Then

            'Publica
            Dim OwnerRoot As New DrakeOwner With {.valore = "1", .testo = "Pubblica", .ordine = "3"}
            ' Super users get all three levels, including public (1).
            DrakeOwner.Add(OwnerRoot)

            'Dominio
            Dim OwnerDom As New DrakeOwner With {.valore = "2", .testo = "Dominio", .ordine = "2"}
            DrakeOwner.Add(OwnerDom)

            'Privata
            Dim OwnerUse As New DrakeOwner With {.valore = "3", .testo = "Privata", .ordine = "1"}
            DrakeOwner.Add(OwnerUse)

        End If

        ' ordine is parsed as an integer for sorting, so the output always runs Privata, Dominio,
        ' Pubblica. For a DM user, Dominio is added first, but the result is [Privata, Dominio].
        Return JsonConvert.SerializeObject(DrakeOwner.OrderBy(Function(x) Integer.Parse(x.ordine)))

    End Function


End Class
