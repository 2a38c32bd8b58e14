' Reads a grid definition and a saved view (ACL) row from the database, and writes a view back
' together with its column layout. Each query is built as text, with every value passed through
' ToSqlLiteral. Each query runs through the shared MyUtil helper inside a SyncLock on that object,
' so concurrent calls on this instance never use it at the same time. Saving first updates or
' inserts the TabGriglieACL row, then replaces the TabGriglieColonne rows keyed by that row's id,
' so the ACL id must be known before any column row is written. Both readers turn DBNull columns
' into empty strings and return Nothing when no row matches.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Security.Cryptography
Imports System.Net.Mail

Imports System.Web.Script.Serialization
Imports Newtonsoft

Imports System.Data.Sql
Imports System.Data.SqlClient
Imports General.VbUtility
Imports Twilio
Imports TalvaVan.WebReportPrint

Partial Public Class WcfUXManager

    ''' <summary>
    ''' Loads the TabGriglie row with the given id and copies each of its columns into a new
    ''' DrakeGrid; if several rows matched, only the first would be used.
    ''' </summary>
    Private Function getGridById(Id As String, errore As String, CRM_UTENTE As String, CRM_DOMINIO As String, forceCached As Boolean) As DrakeGrid
        Dim sql As String = "SELECT * FROM TabGriglie WHERE (id = " & ToSqlLiteral(Id) & ")"
        Dim dt As DataTable
        ' MyUtil is used by every method here, so each call into it is made under a lock on that
        ' same object.
        SyncLock Me.MyUtil
            dt = MyUtil.getDataTable(CommandType.Text, sql, "Griglia", "WcfUtil.svc.vb r345", "",
                                   errore)
        End SyncLock
        ' A Nothing table or an empty result gives Nothing, so callers must check the return value
        ' before reading fields.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim r As DataRow = dt.Rows.Item(0)
            Dim griglia As New DrakeGrid()
            ' Each field gets an empty string when its column is DBNull, otherwise the column
            ' value as read.
            griglia.altezza = If(Not IsDBNull(r("altezza")), r("altezza"), "")
            griglia.cod = If(Not IsDBNull(r("cod")), r("cod"), "")
            griglia.colchiave = If(Not IsDBNull(r("colchiave")), r("colchiave"), "")
            griglia.colrequired = If(Not IsDBNull(r("colrequired")), r("colrequired"), "")
            griglia.colstandard = If(Not IsDBNull(r("colstandard")), r("colstandard"), "")
            griglia.id = If(Not IsDBNull(r("id")), r("id"), "")
            griglia.IdgContatti = If(Not IsDBNull(r("IdgContatti")), r("IdgContatti"), "")
            griglia.larghezza = If(Not IsDBNull(r("larghezza")), r("larghezza"), "")
            griglia.menugriglia = If(Not IsDBNull(r("menugriglia")), r("menugriglia"), "")
            griglia.NomePdf = If(Not IsDBNull(r("NomePdf")), r("NomePdf"), "")
            griglia.numrecord = If(Not IsDBNull(r("numrecord")), r("numrecord"), "")
            griglia.paginatura = If(Not IsDBNull(r("paginatura")), r("paginatura"), "")
            griglia.raggruppamento = If(Not IsDBNull(r("raggruppamento")), r("raggruppamento"), "")
            griglia.skin = If(Not IsDBNull(r("skin")), r("skin"), "")
            griglia.sqlgriglia = If(Not IsDBNull(r("sqlgriglia")), r("sqlgriglia"), "")
            griglia.sqltpl = If(Not IsDBNull(r("sqltpl")), r("sqltpl"), "")
            griglia.strconn = If(Not IsDBNull(r("strconn")), r("strconn"), "")
            griglia.testogriglia = If(Not IsDBNull(r("testogriglia")), r("testogriglia"), "")
            griglia.tipoconn = If(Not IsDBNull(r("tipoconn")), r("tipoconn"), "")
            griglia.tipoDb = If(Not IsDBNull(r("tipoDb")), r("tipoDb"), "")
            griglia.tpledit = If(Not IsDBNull(r("tpledit")), r("tpledit"), "")
            griglia.tplscheda = If(Not IsDBNull(r("tplscheda")), r("tplscheda"), "")
            ' The table is disposed only after every value has been copied into griglia.
            dt.Dispose()
            Return griglia
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Saves a view. A non-empty psIdACL updates that TabGriglieACL row; an empty one inserts a new
    ''' row and takes its generated id. It then deletes that id's column rows and writes colonne in
    ''' one multi-row INSERT. Returns the outcome of the last column statement that ran.
    ''' </summary>
    Private Function saveFiltroACL(psIdACL As String, dto As DrakeVisualizzazione, colonne As List(Of DrakeGridColumn), errore As String) As Boolean

        Dim sql As String
        If psIdACL <> "" Then
            ' The update rewrites every flag from dto and sets idUtente and CRM_DOMINIO to NULL,
            ' so any per-user or per-domain binding on an existing row is cleared by saving.
            sql = "UPDATE TabGriglieACL SET Categoria = " & ToSqlLiteral(dto.Categoria) & ", Descrizione = " & ToSqlLiteral(dto.Descrizione) & ", utenti = " & ToSqlLiteral(dto.utenti) & ", Standard = " & ToSqlLiteral(dto.Standard) & ", grInsert = " & ToSqlLiteral(dto.grInsert) & ", grEdit = " & ToSqlLiteral(dto.grEdit) & ", grDelete = " & ToSqlLiteral(dto.grDelete) & ", grCestino = " & ToSqlLiteral(dto.grCestino) & ", grEsporta = " & ToSqlLiteral(dto.grEsporta) & ", grReport = " & ToSqlLiteral(dto.grReport) & ", grMenu = " & ToSqlLiteral(dto.grMenu) & ", grFiltro = " & ToSqlLiteral(dto.grFiltro) & ", Proprietario = " & ToSqlLiteral(dto.Proprietario) & ", idDomini = " & ToSqlLiteral(dto.idDomini) & ", idUtente = NULL, CRM_DOMINIO = NULL, grPrint = " & ToSqlLiteral(dto.grPrint) & " WHERE id = " & ToSqlLiteral(psIdACL)
            SyncLock Me.MyUtil
                Dim result As Object = Me.MyUtil.ExecuteSQLCommand(sql, "WcfUtil.svc.vb r345", "", CommandType.Text, "")
            End SyncLock
        Else
            ' A new row takes dto.idUtente into the utenti column. It starts with Standard and
            ' grPrint at 0 and leaves idDomini, idUtente and CRM_DOMINIO NULL. SELECT
            ' SCOPE_IDENTITY() in the same batch returns the identity generated by this insert,
            ' which QueryScalar hands back.
            sql = "INSERT INTO TabGriglieACL (idGriglia, Categoria, Descrizione, utenti, Standard, grInsert, grEdit, grDelete, grCestino, grEsporta, grReport, grMenu, grFiltro, Proprietario, idDomini, idUtente, CRM_DOMINIO, grPrint) VALUES (" & ToSqlLiteral(dto.idGriglia) & ", " & ToSqlLiteral(dto.Categoria) & ", " & ToSqlLiteral(dto.Descrizione) & ", " & ToSqlLiteral(dto.idUtente) & ", 0, " & ToSqlLiteral(dto.grInsert) & ", " & ToSqlLiteral(dto.grEdit) & ", " & ToSqlLiteral(dto.grDelete) & ", " & ToSqlLiteral(dto.grCestino) & ", " & ToSqlLiteral(dto.grEsporta) & ", " & ToSqlLiteral(dto.grReport) & ", " & ToSqlLiteral(dto.grMenu) & ", " & ToSqlLiteral(dto.grFiltro) & ", " & ToSqlLiteral(dto.Proprietario) & ", NULL, NULL, NULL, 0) SELECT SCOPE_IDENTITY()"
            Dim result As Object
            SyncLock Me.MyUtil
                result = Me.MyUtil.QueryScalar(CommandType.Text, sql, "WcfUtil.svc.vb r345", "", "")
            End SyncLock

            ' The new id links the column rows below. Because psIdACL is passed ByVal, the caller
            ' does not see this value and gets only the Boolean.
            psIdACL = CStr(result)
        End If


        ' Columns are replaced, not merged: every existing row for this ACL is removed first, so
        ' colonne must carry the whole layout.
        sql = "DELETE FROM TabGriglieColonne WHERE IdACL = " & ToSqlLiteral(psIdACL)
        Dim ris As Boolean
        SyncLock Me.MyUtil
            ris = Me.MyUtil.ExecuteSQLCommand(sql, "WcfUtil.svc.vb r345", "", CommandType.Text, "")
        End SyncLock
        ' If the delete reports failure, no columns are inserted and that False is returned.
        If ris = True AndAlso colonne.Count > 0 Then
            sql = "INSERT INTO TabGriglieColonne (idACL, campodb, campodbgroup, tipovisua, testoheader, widthcol, visible, display, editable, ordinamento, filtro, ordine, formato) VALUES "
            ' A list with n columns gets n-1 value rows ending in a comma here, and the last
            ' row is closed with ";" below. For 3 columns, c runs 0 to 1 and the third row is
            ' added after the loop. An empty colonne skips this INSERT, so the ACL is left
            ' with no column rows.
            For c = 0 To colonne.Count - 2
                sql &= "(" & ToSqlLiteral(psIdACL) & ", " & ToSqlLiteral(colonne(c).campodb) & ", " & ToSqlLiteral(colonne(c).campodbgroup) & ", " & ToSqlLiteral(colonne(c).tipovisua) & ", " & ToSqlLiteral(colonne(c).testoheader) & ", " & ToSqlLiteral(colonne(c).widthcol) & ", " & ToSqlLiteral(colonne(c).visible) & ", " & ToSqlLiteral(colonne(c).display) & ", " & ToSqlLiteral(colonne(c).editable) & ", " & ToSqlLiteral(colonne(c).ordinamento) & ", " & ToSqlLiteral(colonne(c).filtro) & ", " & ToSqlLiteral(colonne(c).ordine) & ", " & ToSqlLiteral(colonne(c).formato) & "),"
            Next
            ' colonne.Last is the item at index Count - 1, the one the loop stopped before. With a
            ' single column the loop does not run, and this line alone forms the INSERT.
            sql &= "(" & ToSqlLiteral(psIdACL) & ", " & ToSqlLiteral(colonne.Last.campodb) & ", " & ToSqlLiteral(colonne.Last.campodbgroup) & ", " & ToSqlLiteral(colonne.Last.tipovisua) & ", " & ToSqlLiteral(colonne.Last.testoheader) & ", " & ToSqlLiteral(colonne.Last.widthcol) & ", " & ToSqlLiteral(colonne.Last.visible) & ", " & ToSqlLiteral(colonne.Last.display) & ", " & ToSqlLiteral(colonne.Last.editable) & ", " & ToSqlLiteral(colonne.Last.ordinamento) & ", " & ToSqlLiteral(colonne.Last.filtro) & ", " & ToSqlLiteral(colonne.Last.ordine) & ", " & ToSqlLiteral(colonne.Last.formato) & ");"

            SyncLock Me.MyUtil
                ris = Me.MyUtil.ExecuteSQLCommand(sql, "WcfUtil.svc.vb r345", "", CommandType.Text, "")
            End SyncLock

        Else
            Return ris
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Reads the TabGriglieACL row with the given id into a DrakeVisualizzazione, mapping DBNull to
    ''' empty strings. The query filters on id alone; idgriglia is not part of it. Returns Nothing
    ''' when the table is Nothing or has no rows.
    ''' </summary>
    Private Function getFiltroACL(Id As String, idgriglia As String, errore As String) As DrakeVisualizzazione
        Dim sql As String = "Select * From TabGriglieACL Where (id =" & ToSqlLiteral(Id) & ")"
        Dim dt As DataTable
        SyncLock Me.MyUtil
            dt = MyUtil.getDataTable(CommandType.Text, sql, "ACLScelta", "WcfUtil.svc.vb r345", "",
                                   errore)
        End SyncLock
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim r As DataRow = dt.Rows.Item(0)
            Dim filtro As New DrakeVisualizzazione()
            filtro.id = If(Not IsDBNull(r("id")), r("id"), "")
            filtro.idGriglia = If(Not IsDBNull(r("idGriglia")), r("idGriglia"), "")
            filtro.Categoria = If(Not IsDBNull(r("Categoria")), r("Categoria"), "")
            filtro.Descrizione = If(Not IsDBNull(r("Descrizione")), r("Descrizione"), "")
            filtro.utenti = If(Not IsDBNull(r("utenti")), r("utenti"), "")
            filtro.Standard = If(Not IsDBNull(r("Standard")), r("Standard"), "")
            filtro.grInsert = If(Not IsDBNull(r("grInsert")), r("grInsert"), "")
            filtro.grEdit = If(Not IsDBNull(r("grEdit")), r("grEdit"), "")
            filtro.grDelete = If(Not IsDBNull(r("grDelete")), r("grDelete"), "")
            filtro.grCestino = If(Not IsDBNull(r("grCestino")), r("grCestino"), "")
            filtro.grEsporta = If(Not IsDBNull(r("grEsporta")), r("grEsporta"), "")
            filtro.grReport = If(Not IsDBNull(r("grReport")), r("grReport"), "")
            filtro.grMenu = If(Not IsDBNull(r("grMenu")), r("grMenu"), "")
            filtro.grFiltro = If(Not IsDBNull(r("grFiltro")), r("grFiltro"), "")
            filtro.Proprietario = If(Not IsDBNull(r("Proprietario")), r("Proprietario"), "")
            filtro.idDomini = If(Not IsDBNull(r("idDomini")), r("idDomini"), "")
            filtro.idUtente = If(Not IsDBNull(r("idUtente")), r("idUtente"), "")
            filtro.CRM_DOMINIO = If(Not IsDBNull(r("CRM_DOMINIO")), r("CRM_DOMINIO"), "")
            filtro.grPrint = If(Not IsDBNull(r("grPrint")), r("grPrint"), "")
            ' Disposal happens after every column has been copied into filtro.
            dt.Dispose()
            Return filtro
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Turns any value into a quoted SQL string literal. Convert.ToString gives an empty string for
    ''' Nothing, each single quote is doubled, and the result is wrapped in quotes. For example,
    ''' O'Neil becomes 'O''Neil' and Nothing becomes ''. Numbers and booleans are quoted as well, so
    ''' True becomes 'True'.
    ''' </summary>
    Private Shared Function ToSqlLiteral(value As Object) As String
        Return "'" & Convert.ToString(value).Replace("'", "''") & "'"
    End Function

End Class
