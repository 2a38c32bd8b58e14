Imports System
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.IO.Compression
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Xml.XPath
Imports Twilio
Imports WebReportPrint
Imports Twilio.Types
Imports Twilio.Rest.Api.V2010.Account
Imports System.Data.SqlClient
Imports System.ServiceModel.Activation
Partial Public Class WcfUtil
#Disable Warning IDE1006 ' Stili di denominazione

    ''' <summary>
    ''' Doubles every single quote so the value stays inside a T-SQL string literal. For example,
    ''' O'Neil becomes O''Neil, which SQL Server reads back as O'Neil.
    ''' </summary>
    Private Shared Function EscapeSqlValue(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

#Region "FUNZIONI UpsertMultipleDrakeGridConfig - UpsertDrakeGridColumnLayout - DeleteMultipleDrakeGridConfig"

    Partial Friend NotInheritable Class ScritturaColonne

        ''' <summary>
        ''' Replaces the stored layout in two steps: it deletes every TabGriglieColonne row for
        ''' IdACL, then writes all of Colonne in one multi-row INSERT. The inserted rows take idACL
        ''' from each column object, not from the IdACL field, so they replace the deleted layout
        ''' only when they carry the same value. The two commands run separately, so a failed insert
        ''' leaves the grid with no stored columns.
        ''' </summary>
        Friend Function UpsertColumnLayout() As Boolean
            Dim deleteResult As Boolean
            Dim insertResult As Boolean

            'DELETE LAYOUT OLD
            SqlText = "DELETE FROM TabGriglieColonne WHERE IdACL = '" & EscapeSqlValue(IdACL) & "'"

            ' Every call through Parent.MyUtil in these classes is wrapped in SyncLock on the same
            ' object, which serializes access to that shared helper.
            SyncLock Parent.MyUtil
                deleteResult = Parent.MyUtil.ExecuteSQLCommand(SqlText, "WcfUtil.svc.vb r345", "", System.Data.CommandType.Text, "")
            End SyncLock

            ' When the delete fails, or Colonne is empty, no INSERT is built and the delete's
            ' outcome is returned. So an empty list with a successful delete returns True and
            ' leaves the grid with no columns.
            If deleteResult = True AndAlso Colonne.Count > 0 Then
                'INSERT NEW LAYOUT TO DB
                SqlText = "INSERT INTO TabGriglieColonne (idACL, campodb, campodbgroup, tipovisua, testoheader, widthcol, visible, display, editable, ordinamento, filtro, ordine, formato) VALUES "
                ' The loop stops one short of the end so that each of these rows can end with a
                ' comma. The final row is appended below and closes with ");". With three columns,
                ' the loop writes items 0 and 1 and Last supplies item 2. With one column, the
                ' range 0 To -1 runs no iterations.
                For i As Integer = 0 To Colonne.Count - 2 Step 1

                    ' All thirteen values are sent as quoted text, in the same order as the column
                    ' list in the INSERT. Adding or moving a column means changing that list, this
                    ' block and the Last block together.
                    SqlText = SqlText & "(" &
                                    "'" & EscapeSqlValue(Colonne.Item(i).idACL) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).campodb) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).campodbgroup) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).tipovisua) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).testoheader) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).widthcol) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).visible) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).display) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).editable) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).ordinamento) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).filtro) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).ordine) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Item(i).formato) & "'" &
                                   "),"

                Next

                ' Must stay field-for-field identical to the loop body above. Only the closing
                ' ");" differs, which ends the statement.
                SqlText = SqlText & "(" &
                                    "'" & EscapeSqlValue(Colonne.Last.idACL) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.campodb) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.campodbgroup) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.tipovisua) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.testoheader) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.widthcol) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.visible) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.display) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.editable) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.ordinamento) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.filtro) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.ordine) & "', " &
                                    "'" & EscapeSqlValue(Colonne.Last.formato) & "'" &
                                    ");"

                ' The result of the method is this command's outcome alone, since the delete has
                ' already succeeded to get here.
                SyncLock Parent.MyUtil
                    insertResult = Parent.MyUtil.ExecuteSQLCommand(SqlText, "WcfUtil.svc.vb r345", "", System.Data.CommandType.Text, "")
                End SyncLock
            Else

                Return deleteResult
            End If

            Return insertResult
        End Function
    End Class

    ''' <summary>
    ''' Reads the stored column layout of one view. The caller fills the public fields, including
    ''' Parent, before GetColonne runs.
    ''' </summary>
    Friend NotInheritable Class LetturaColonne
        Public SqlText As String
        Public IdACL As String
        Public NomeConn As String
        Public Parent As WcfUtil

        ''' <summary>
        ''' Copies the query text, view id and connection name but not Parent. Parent must be set
        ''' afterwards, or the SyncLock on Parent.MyUtil in GetColonne throws. A Nothing argument
        ''' gives an instance with every field unset.
        ''' </summary>
        Public Sub New(ByVal other As LetturaColonne)
            If other IsNot Nothing Then
                SqlText = other.SqlText
                IdACL = other.IdACL
                NomeConn = other.NomeConn
            End If
        End Sub

        ''' <summary>
        ''' Builds the column list in two passes. One query loads the stored columns in ordine
        ''' order. Then each row is enriched with classe, tooltip and tipologia before being mapped
        ''' into a DrakeGridColumn.
        ''' </summary>
        Private Function GetColonne() As List(Of WcfUtil.DrakeGridColumn)
            Dim ListaColonne As New List(Of WcfUtil.DrakeGridColumn)

            SqlText = String.Empty
            ' A column is dropped when its campodb equals 'v' + TABELLA + '.' + CODICE for a
            ' CRM_ATTRIBUTI row with ATTIVATO = 0. For example, TABELLA Clienti and CODICE X1 hide
            ' vClienti.X1. fieldName is '' when speciale is 1, or is NULL because the LEFT JOIN
            ' found no TabGriglieTipoVisua row. Otherwise it is campodb wrapped in brackets.
            SqlText = "SELECT COL.campodb, COL.campodbgroup, COL.display, COL.editable, COL.filtro, COL.id, COL.idACL, COL.ordinamento, COL.ordine, COL.testoheader, COL.tipovisua, COL.formato, COL.visible, COL.widthcol, CASE WHEN COALESCE (speciale, 1) = 1 THEN '' ELSE '[' + COL.campodb + ']' END AS fieldName FROM TabGriglieColonne AS COL LEFT OUTER JOIN TabGriglieTipoVisua ON COL.tipovisua = TabGriglieTipoVisua.Codice WHERE (COL.idACL = '" & EscapeSqlValue(IdACL) & "') AND (COL.campodb NOT IN (SELECT 'v' + TABELLA + '.' + CODICE AS Expr1 FROM CRM_ATTRIBUTI WHERE (ATTIVATO = 0))) ORDER BY COL.ordine"

            Dim dtColonne As DataTable
            SyncLock Parent.MyUtil
                ' This query uses NomeConn, while the per-column lookup below passes an empty
                ' connection name.
                dtColonne = Parent.MyUtil.getDataTable(System.Data.CommandType.Text, SqlText, "ColonneGriglia", "WcfUtil.svc.vb r345", "", NomeConn)
            End SyncLock

            Dim classe As String = String.Empty
            Dim tooltip As String = String.Empty
            Dim tipologia As String = String.Empty
            Dim speciale As String = String.Empty
            Dim dtInfoCol As New DataTable
            SqlText = String.Empty

            ' The four enrichment values are reset at the top of each row, so one column's lookup
            ' result never carries over to the next.
            For Each row As DataRow In dtColonne.Rows
                Dim offset As Integer
                Dim tableAlias As String
                Dim codiceCampo As String
                classe = String.Empty
                tooltip = String.Empty
                tipologia = String.Empty
                speciale = String.Empty

                ' A dotted campodb is split into a table alias and a field code. With two parts,
                ' such as vClienti.X1, offset is 0 and parts 0 and 1 are used. With more parts,
                ' such as dbo.vClienti.X1, offset is 1 and parts 1 and 2 are used, so any further
                ' parts are ignored.
                If row("campodb").ToString().Contains(".") Then
                    offset = CInt(IIf(row("campodb").split(".").length = 2, 0, 1))
                    tableAlias = row("campodb").ToString().Split("."c)(0 + offset)
                    codiceCampo = row("campodb").ToString().Split("."c)(1 + offset)
                    ' The stored procedure is called with the alias and code and an empty
                    ' @tabella. Both values are quoted text, escaped the same way as the other
                    ' literals.
                    SqlText = "EXEC dbo.dsutility_getFieldInfoFromCodiceCampo @tableAlias = '" & EscapeSqlValue(tableAlias.ToString()) & "', @tabella = '', @CodiceCampo = '" & EscapeSqlValue(codiceCampo.ToString()) & "'"

                    SyncLock Parent.MyUtil
                        dtInfoCol = Parent.MyUtil.getDataTable(System.Data.CommandType.Text, SqlText, "dtInfoCol", "WcfUtil.svc.vb r345", "", "")
                    End SyncLock

                    ' Only the first returned row is read. When the procedure returns no rows, the
                    ' column keeps an empty classe, tooltip and tipologia. speciale stays empty in
                    ' both cases.
                    If Not dtInfoCol Is Nothing AndAlso dtInfoCol.Rows.Count > 0 Then
                        classe = "Colonna Speciale"
                        tooltip = dtInfoCol.Rows(0)("DescrizioneClasseAttributo").ToString()
                        tipologia = dtInfoCol.Rows(0)("TIPOLOGIA").ToString()
                    End If
                Else
                    ' A campodb without a dot is always marked special, with speciale "1" and
                    ' tipologia taken from the tipovisua value (DataRow name lookup ignores case).
                    ' CStr of a DBNull throws, so such rows need a non-null tipovisua.
                    classe = "Colonna Speciale"
                    speciale = CStr(1)
                    tipologia = CStr(row("TipoVisua"))
                End If

                ' Every database field maps one to one, with DBNull turned into "". The four
                ' enrichment values come from the branch above.
                Dim colonna As WcfUtil.DrakeGridColumn = New WcfUtil.DrakeGridColumn With {
                    .campodb = If(Not IsDBNull(row("campodb")), row("campodb"), ""),
                    .campodbgroup = If(Not IsDBNull(row("campodbgroup")), row("campodbgroup"), ""),
                    .display = If(Not IsDBNull(row("display")), row("display"), ""),
                    .editable = If(Not IsDBNull(row("editable")), row("editable"), ""),
                    .fieldName = If(Not IsDBNull(row("fieldName")), row("fieldName"), ""),
                    .filtro = If(Not IsDBNull(row("filtro")), row("filtro"), ""),
                    .formato = If(Not IsDBNull(row("formato")), row("formato"), ""),
                    .id = If(Not IsDBNull(row("id")), row("id"), ""),
                    .idACL = If(Not IsDBNull(row("idACL")), row("idACL"), ""),
                    .ordinamento = If(Not IsDBNull(row("ordinamento")), row("ordinamento"), ""),
                    .ordine = If(Not IsDBNull(row("ordine")), row("ordine"), ""),
                    .testoheader = If(Not IsDBNull(row("testoheader")), row("testoheader"), ""),
                    .tipovisua = If(Not IsDBNull(row("tipovisua")), row("tipovisua"), ""),
                    .visible = If(Not IsDBNull(row("visible")), row("visible"), ""),
                    .widthcol = If(Not IsDBNull(row("widthcol")), row("widthcol"), ""),
                    .classe = classe.ToString(),
                    .speciale = speciale,
                    .tipologia = tipologia,
                    .tooltip = tooltip
                }
                ListaColonne.Add(colonna)
            Next

            dtInfoCol.Dispose()
            dtColonne.Dispose()
            Return ListaColonne
        End Function
    End Class

#End Region
#Region "OPERAZIONI SU ACL"

    ''' <summary>
    ''' Loads one TabGriglie row by id into a DrakeGrid. It returns Nothing when the table is
    ''' Nothing or has no rows. If several rows match, only the first is read.
    ''' </summary>
    Friend NotInheritable Class LetturaGriglia
        Public SqlText As String
        Public CodGriglia As String
        Public NomeConn As String
        Public Parent As WcfUtil

        Friend Function ReadGridLayout() As WcfUtil.DrakeGrid

            SqlText = "SELECT * FROM TabGriglie WHERE (id = '" & EscapeSqlValue(CodGriglia) & "')"

            Dim dtResult As DataTable
            SyncLock Parent.MyUtil
                dtResult = Parent.MyUtil.getDataTable(System.Data.CommandType.Text, SqlText, "Griglia", "WcfUtil.svc.vb r345", "", NomeConn)
            End SyncLock

            If Not dtResult Is Nothing AndAlso dtResult.Rows.Count > 0 Then
                'ASSIGN VALUES
                With dtResult.Rows(0)
                    Dim MenuResult As New WcfUtil.DrakeGrid
                    ' Each field copies its column as stored, and DBNull becomes "". The mapping
                    ' reads these 22 columns by name, so a renamed column throws here.
                    MenuResult.altezza = If(Not IsDBNull(.Item("altezza")), .Item("altezza"), "")
                    MenuResult.cod = If(Not IsDBNull(.Item("cod")), .Item("cod"), "")
                    MenuResult.colchiave = If(Not IsDBNull(.Item("colchiave")), .Item("colchiave"), "")
                    MenuResult.colrequired = If(Not IsDBNull(.Item("colrequired")), .Item("colrequired"), "")
                    MenuResult.colstandard = If(Not IsDBNull(.Item("colstandard")), .Item("colstandard"), "")
                    MenuResult.id = If(Not IsDBNull(.Item("id")), .Item("id"), "")
                    MenuResult.IdgContatti = If(Not IsDBNull(.Item("IdgContatti")), .Item("IdgContatti"), "")
                    MenuResult.larghezza = If(Not IsDBNull(.Item("larghezza")), .Item("larghezza"), "")
                    MenuResult.menugriglia = If(Not IsDBNull(.Item("menugriglia")), .Item("menugriglia"), "")
                    MenuResult.NomePdf = If(Not IsDBNull(.Item("NomePdf")), .Item("NomePdf"), "")
                    MenuResult.numrecord = If(Not IsDBNull(.Item("numrecord")), .Item("numrecord"), "")
                    MenuResult.paginatura = If(Not IsDBNull(.Item("paginatura")), .Item("paginatura"), "")
                    MenuResult.raggruppamento = If(Not IsDBNull(.Item("raggruppamento")), .Item("raggruppamento"), "")
                    MenuResult.skin = If(Not IsDBNull(.Item("skin")), .Item("skin"), "")
                    MenuResult.sqlgriglia = If(Not IsDBNull(.Item("sqlgriglia")), .Item("sqlgriglia"), "")
                    MenuResult.sqltpl = If(Not IsDBNull(.Item("sqltpl")), .Item("sqltpl"), "")
                    MenuResult.strconn = If(Not IsDBNull(.Item("strconn")), .Item("strconn"), "")
                    MenuResult.testogriglia = If(Not IsDBNull(.Item("testogriglia")), .Item("testogriglia"), "")
                    MenuResult.tipoconn = If(Not IsDBNull(.Item("tipoconn")), .Item("tipoconn"), "")
                    MenuResult.tipoDb = If(Not IsDBNull(.Item("tipoDb")), .Item("tipoDb"), "")
                    MenuResult.tpledit = If(Not IsDBNull(.Item("tpledit")), .Item("tpledit"), "")
                    MenuResult.tplscheda = If(Not IsDBNull(.Item("tplscheda")), .Item("tplscheda"), "")

                    dtResult.Dispose()
                    Return MenuResult
                End With

            Else

                Return Nothing

            End If

        End Function
    End Class

    ''' <summary>
    ''' Overwrites the settings of one TabGriglieACL row, the one whose id equals CodGriglia, with
    ''' the values in AclOptions.
    ''' </summary>
    Friend NotInheritable Class ApplicaAcl
        Public SqlText As String
        Public AclOptions As WcfUtil.DrakeVisualizzazione
        Public CodGriglia As String
        Public Parent As WcfUtil

        ''' <summary>
        ''' Returns ExecuteSQLCommand's result boxed as Object. This class has no connection name,
        ''' so the command is sent with an empty one.
        ''' </summary>
        Friend Function ApplyAclSetting() As Object

            Dim Objresult As Object

            ' All seventeen listed columns are written on every call, with no partial update. A
            ' property left as Nothing concatenates as an empty string, so it replaces the stored
            ' value with ''. id and idGriglia are not touched.
            SqlText = "UPDATE TabGriglieACL " &
                "SET Categoria = '" & EscapeSqlValue(AclOptions.Categoria) & "', " &
                "Descrizione = '" & EscapeSqlValue(AclOptions.Descrizione) & "', " &
                "utenti = '" & EscapeSqlValue(AclOptions.utenti) & "', " &
                "Standard = '" & EscapeSqlValue(AclOptions.Standard) & "', " &
                "grInsert = '" & EscapeSqlValue(AclOptions.grInsert) & "', " &
                "grEdit = '" & EscapeSqlValue(AclOptions.grEdit) & "', " &
                "grDelete = '" & EscapeSqlValue(AclOptions.grDelete) & "', " &
                "grCestino = '" & EscapeSqlValue(AclOptions.grCestino) & "', " &
                "grEsporta = '" & EscapeSqlValue(AclOptions.grEsporta) & "', " &
                "grReport = '" & EscapeSqlValue(AclOptions.grReport) & "', " &
                "grMenu = '" & EscapeSqlValue(AclOptions.grMenu) & "', " &
                "grFiltro = '" & EscapeSqlValue(AclOptions.grFiltro) & "', " &
                "Proprietario = '" & EscapeSqlValue(AclOptions.Proprietario) & "', " &
                "idDomini = '" & EscapeSqlValue(AclOptions.idDomini) & "', " &
                "idUtente = '" & EscapeSqlValue(AclOptions.idUtente) & "', " &
                "CRM_DOMINIO = '" & EscapeSqlValue(AclOptions.CRM_DOMINIO) & "', " &
                "grPrint = '" & EscapeSqlValue(AclOptions.grPrint) & "' " &
                "WHERE id = '" & EscapeSqlValue(CodGriglia) & "'"

            SyncLock Parent.MyUtil
                Objresult = Parent.MyUtil.ExecuteSQLCommand(SqlText, "WcfUtil.svc.vb r345", "", System.Data.CommandType.Text, "")
            End SyncLock

            Return Objresult
        End Function
    End Class

    ''' <summary>
    ''' Reads back one TabGriglieACL row by id. Its fields are the seventeen written by ApplicaAcl,
    ''' plus id and idGriglia.
    ''' </summary>
    Friend NotInheritable Class AclScelta
        Public SelectItem As String
        Public CodGriglia As String
        Public NomeConn As String
        Public Parent As WcfUtil

        Friend Function GetACLChoiced() As WcfUtil.DrakeVisualizzazione

            ' SelectItem holds the query text, rebuilt on each call from CodGriglia.
            SelectItem = "Select * From TabGriglieACL Where (id ='" & EscapeSqlValue(CodGriglia) & "')"

            Dim dtResult As DataTable
            SyncLock Parent.MyUtil
                dtResult = Parent.MyUtil.getDataTable(System.Data.CommandType.Text, SelectItem, "ACLScelta", "WcfUtil.svc.vb r345", "", NomeConn)
            End SyncLock

            ' Nothing means no row matched CodGriglia or the query returned no table. Otherwise
            ' only the first row is mapped, with DBNull becoming "" in each field.
            If Not dtResult Is Nothing AndAlso dtResult.Rows.Count > 0 Then
                'ASSIGN VALUES
                With dtResult.Rows(0)
                    Dim ACLResult As New WcfUtil.DrakeVisualizzazione
                    ACLResult.id = If(Not IsDBNull(.Item("id")), .Item("id"), "")
                    ACLResult.idGriglia = If(Not IsDBNull(.Item("idGriglia")), .Item("idGriglia"), "")
                    ACLResult.Categoria = If(Not IsDBNull(.Item("Categoria")), .Item("Categoria"), "")
                    ACLResult.Descrizione = If(Not IsDBNull(.Item("Descrizione")), .Item("Descrizione"), "")
                    ACLResult.utenti = If(Not IsDBNull(.Item("utenti")), .Item("utenti"), "")
                    ACLResult.Standard = If(Not IsDBNull(.Item("Standard")), .Item("Standard"), "")
                    ACLResult.grInsert = If(Not IsDBNull(.Item("grInsert")), .Item("grInsert"), "")
                    ACLResult.grEdit = If(Not IsDBNull(.Item("grEdit")), .Item("grEdit"), "")
                    ACLResult.grDelete = If(Not IsDBNull(.Item("grDelete")), .Item("grDelete"), "")
                    ACLResult.grCestino = If(Not IsDBNull(.Item("grCestino")), .Item("grCestino"), "")
                    ACLResult.grEsporta = If(Not IsDBNull(.Item("grEsporta")), .Item("grEsporta"), "")
                    ACLResult.grReport = If(Not IsDBNull(.Item("grReport")), .Item("grReport"), "")
                    ACLResult.grMenu = If(Not IsDBNull(.Item("grMenu")), .Item("grMenu"), "")
                    ACLResult.grFiltro = If(Not IsDBNull(.Item("grFiltro")), .Item("grFiltro"), "")
                    ACLResult.Proprietario = If(Not IsDBNull(.Item("Proprietario")), .Item("Proprietario"), "")
                    ACLResult.idDomini = If(Not IsDBNull(.Item("idDomini")), .Item("idDomini"), "")
                    ACLResult.idUtente = If(Not IsDBNull(.Item("idUtente")), .Item("idUtente"), "")
                    ACLResult.CRM_DOMINIO = If(Not IsDBNull(.Item("CRM_DOMINIO")), .Item("CRM_DOMINIO"), "")
                    ACLResult.grPrint = If(Not IsDBNull(.Item("grPrint")), .Item("grPrint"), "")

                    dtResult.Dispose()
                    Return ACLResult
                End With
            Else
                Return Nothing
            End If

        End Function
    End Class
#End Region

End Class
