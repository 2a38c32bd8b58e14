Imports System.Data.SqlClient
Imports System.Linq
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.HttpRequest
Imports System.Web.UI
Imports System.Web.UI.Page
Imports TalvaVan.Utility
Imports Newtonsoft.Json
Imports System.IO.File
Imports System.Web.HttpServerUtility
Imports System.Xml.Serialization
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.Data
Imports System.Web.HttpContext
Imports Twilio
Imports Twilio.Rest.Api
Imports Twilio.Rest.Api.V2010.Account
Imports System.Web.HttpResponse
Imports System.Web.HttpApplication
Imports CrystalDecisions.ReportSource
Imports System.ComponentModel
Imports TalvaVan.TemplateEngine
Imports System.Collections.Generic
Imports TalvaVan.Wcf_KSM.FileSystemClass.FileSystemClass
Imports TalvaVan.Wcf_KSM
Imports System.Text.RegularExpressions.Regex
Imports TalvaVan.Wcf_KSM.Wcf_KSM
Imports Newtonsoft
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel.Activation
Imports System.Xml.Serialization.XmlElementAttribute
Imports System.Xml.Serialization.XmlRootAttribute
Imports System.Data.Common
Imports TalvaVan.Utility.ReportData
Imports Twilio.Types

Partial Public Class WcfUXManager
#Region "Custom"
    ''' <summary>
    ''' Recupera la struttura della griglia in modo dinamico e multitabella basata sui dizionari
    ''' </summary>
    Private Function getGridStruttureDinamicheList(AMBITO As String, AuthUser As String, CODICEMODULO As String, ACL As String) As List(Of DrakeGridColumn)
        ' Collects one DrakeGridColumn for each dictionary row whose INSCHEDA is not 0, in row
        ' order: the dictionary fields first and the special columns appended afterwards. The list
        ' is returned even when it is empty.
        Dim BaseList As New List(Of DrakeGridColumn)
        ' Declared as String but assigned the numbers 1 or 0 below, so each column's speciale
        ' value ends up as "1" or "0".
        Dim speciali As String = String.Empty
        Dim dtDizionari As New DataTable
        Dim dtDizionarioAmbiti As New DataTable

        ' A Nothing AMBITO becomes an empty string, and single quotes are doubled before the value
        ' goes into the SQL text. Only a scalar equal to 1 marks the ambito as mixed. Each call on
        ' MyUtil in this method is wrapped in SyncLock on that same object, so concurrent requests
        ' never use it at the same moment from here.
        Dim isAmbitoMisto As Boolean
        SyncLock MyUtil
            isAmbitoMisto = IIf(MyUtil.QueryScalar(CommandType.Text, $"SELECT Misto FROM CRM_AMBITI WHERE CODICEAMBITO = '{If(AMBITO, "").Replace("'", "''")}'", "GestioneColonneGriglia.aspx.vb r39", AuthUser, "") = 1, True, False)
        End SyncLock
        ' For a plain ambito the dictionary is read once. The module code is wrapped as %|code|%
        ' before it is passed to the procedure.
        If Not isAmbitoMisto Then
            'recupero la struttura del dizionario dell'ambito
            SyncLock MyUtil
                dtDizionari = MyUtil.getDataTable(CommandType.Text, $"EXEC dbo.dsutility_GetAllAliasFieldAndInfoByModule @Modulo = '%|{If(CODICEMODULO, "").Replace("'", "''")}|%'", "dt", "WcfUtil.svc.vb r345", "", "")
            End SyncLock
        Else

            'recupero tutti gli ambiti figli sui quali andrà ricostruita la struttura della griglia e l'elenco dei dati
            SyncLock MyUtil
                ' Gives one row for each child ambito linked to the mixed ambito that also has a
                ' TabGriglie row. The AMBITO column of each row later prefixes the field names.
                dtDizionarioAmbiti = MyUtil.getDataTable(CommandType.Text, $"SELECT menugriglia as AMBITO, tplScheda AS MODULO FROM CRM_AMBITI_MISTI INNER JOIN TabGriglie ON CRM_AMBITI_MISTI.AMBITO_FIGLIO = TabGriglie.menugriglia WHERE AMBITO_MISTO = '{If(AMBITO, "").Replace("'", "''")}'", "dtModuli", "GestioneColonneGriglia.vb r335", AuthUser, "")
            End SyncLock

            SyncLock MyUtil
                ' The dictionary is fetched again for each child ambito, and every "[" in each
                ' fieldName gets that child's name after it. For example, with AMBITO "A1",
                ' "[vX.COD]" becomes "[A1.vX.COD]". This keeps identical fields of different
                ' children apart.
                For dr = 0 To dtDizionarioAmbiti.Rows.Count - 1
                    If dr = 0 Then
                        ' The first child's table becomes the base table. The fieldName column is
                        ' made writable before the rename loop, because assigning to a read-only
                        ' DataColumn throws.
                        dtDizionari = MyUtil.getDataTable(CommandType.Text, $"EXEC dbo.dsutility_GetAllAliasFieldAndInfoByModule @Modulo = '%|{If(CODICEMODULO, "").Replace("'", "''")}|%'", "dt", "WcfUtil.svc.vb r345", "", "")
                        dtDizionari.Columns("fieldName").ReadOnly = False
                        For Each li In dtDizionari.Rows
                            li("fieldName") = li("fieldName").ToString.Replace("[", "[" + dtDizionarioAmbiti.Rows(dr)("AMBITO") + ".")
                        Next
                    Else
                        Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, $"EXEC dbo.dsutility_GetAllAliasFieldAndInfoByModule @Modulo = '%|{If(CODICEMODULO, "").Replace("'", "''")}|%'", "dt", "WcfUtil.svc.vb r345", "", "")
                        dt.Columns("fieldName").ReadOnly = False
                        For Each li In dt.Rows
                            li("fieldName") = li("fieldName").ToString.Replace("[", "[" + dtDizionarioAmbiti.Rows(dr)("AMBITO") + ".")
                        Next
                        ' Merge adds the renamed rows of every later child to the base table, so
                        ' the result holds the fields of all children.
                        dtDizionari.Merge(dt)
                    End If
                Next
            End SyncLock
        End If

        ' primo giro aggiungo le speciali
        For Each tSpeciale As GridSpecialColumns In System.Enum.GetValues(GetType(GridSpecialColumns))
            Dim campodb = System.Enum.GetName(GetType(GridSpecialColumns), tSpeciale).ToUpper
            Dim rigaSpeciale = dtDizionari.NewRow
            rigaSpeciale("fieldName") = campodb
            ' The ID is the enum value negated, so value 3 gives ID -3.
            rigaSpeciale("ID") = tSpeciale * -1
            rigaSpeciale("TABELLA") = "SPECIALE"
            rigaSpeciale("CODICE") = campodb
            rigaSpeciale("CLASSE") = "GEN"
            rigaSpeciale("DescrizioneClasseAttributo") = "Classe Generica"
            rigaSpeciale("TIPOLOGIA") = tSpeciale
            rigaSpeciale("IDPADRE") = -1
            rigaSpeciale("SURVEY") = 0
            rigaSpeciale("DESCRIZIONE") = campodb
            rigaSpeciale("ETICHETTA") = campodb
            rigaSpeciale("TIPO") = 0
            rigaSpeciale("DECIMALI") = 0
            rigaSpeciale("CONTROLLO") = ""
            rigaSpeciale("WIDTH") = 35
            rigaSpeciale("FORMAT") = ""
            rigaSpeciale("VALDEFAULT") = ""
            rigaSpeciale("VALDEFAULTMODIF") = 0
            rigaSpeciale("REQUIRED") = 0
            rigaSpeciale("DOMINI") = ""
            rigaSpeciale("ATTIVATO") = 1
            rigaSpeciale("INFILTRO") = 1
            ' INSCHEDA = 1 lets each special row pass the INSCHEDA = 0 skip in the loop below.
            rigaSpeciale("INSCHEDA") = 1
            rigaSpeciale("INTRUST") = 0
            rigaSpeciale("INLINGUA") = 1
            rigaSpeciale("utentemodifica") = ""
            rigaSpeciale("datamodifica") = DateTime.Now
            rigaSpeciale("ORDINEDRP") = ""
            rigaSpeciale("MASK") = ""
            rigaSpeciale("AUTOGENERATEDRPITEM") = 0
            ' The rows are appended after the dictionary rows, so the special columns come last in
            ' the returned list.
            dtDizionari.Rows.Add(rigaSpeciale)
        Next

        If Not dtDizionari Is Nothing OrElse dtDizionari.Rows.Count > 0 Then
            ' Each remaining dictionary row, real or special, becomes exactly one grid column.
            For Each campoDizionario In dtDizionari.Rows
                'salto i campi nella scheda = 0
                If campoDizionario("INSCHEDA") = 0 Then
                    Continue For
                End If

                Dim visual As String = String.Empty
                Dim gridColumn As DrakeGridColumn
                Dim dt As DataTable
                Dim sql As String

                ' A fieldName without a dot is a special column: speciali is 1 and the display
                ' type is the TIPOLOGIA value. A dotted field looks up its TIPO in CRM_TIPODATI
                ' and takes VALOREGRID as its display type. When no matching row exists, visual
                ' stays empty.
                If Not campoDizionario("fieldName").ToString.Contains(".") Then
                    speciali = 1
                    visual = If(Not IsDBNull(campoDizionario("TIPOLOGIA")), campoDizionario("TIPOLOGIA"), "")
                Else
                    speciali = 0
                    sql = "Select * From CRM_TIPODATI Where VALORE = '" + campoDizionario("TIPO").ToString + "'"
                    SyncLock MyUtil
                        dt = MyUtil.getDataTable(CommandType.Text, sql, "TipoDati", "WcfUtil.svc.vb r345", "", "")
                    End SyncLock
                    ' The lookup table is disposed only when it returned a row.
                    If dt.Rows.Count > 0 Then
                        visual = dt.Rows(0)("VALOREGRID")
                        dt.Dispose()
                    End If

                End If

                Dim wColumn As String = String.Empty
                ' A null or zero WIDTH becomes "100". Any other value is converted to text, so 35
                ' gives "35".
                If IsDBNull(campoDizionario("WIDTH")) OrElse campoDizionario("WIDTH") = 0 Then
                    wColumn = "100"
                Else
                    wColumn = campoDizionario("WIDTH")
                End If

                ' campodb is fieldName with the brackets removed ("[A1.vX.COD]" gives
                ' "A1.vX.COD"), while fieldName keeps them. Every column starts visible, displayed
                ' and sortable, not editable and not filtered, and takes the ACL argument as its
                ' idACL.
                gridColumn = New DrakeGridColumn With {.testoheader = If(Not IsDBNull(campoDizionario("Etichetta")), campoDizionario("Etichetta"), ""),
                     .campodb = If(Not IsDBNull(campoDizionario("fieldName")), campoDizionario("fieldName").ToString.Replace("[", "").Replace("]", ""), ""),
                     .fieldName = If(Not IsDBNull(campoDizionario("fieldName")), campoDizionario("fieldName"), ""),
                     .classe = If(Not IsDBNull(campoDizionario("DescrizioneClasseAttributo")), campoDizionario("DescrizioneClasseAttributo"), ""),
                     .tipologia = If(Not IsDBNull(campoDizionario("TIPOLOGIA")), campoDizionario("TIPOLOGIA"), ""),
                     .speciale = speciali,
                     .tipovisua = visual,
                     .widthcol = wColumn,
                     .tooltip = If(Not IsDBNull(campoDizionario("Etichetta")), campoDizionario("Etichetta"), ""),
                     .visible = 1,
                     .display = 1,
                     .editable = 0,
                     .ordinamento = 1,
                     .filtro = 0,
                     .formato = String.Empty,
                     .idACL = ACL.ToString,
                     .id = If(Not IsDBNull(campoDizionario("ID")), campoDizionario("ID"), "")
                }
                BaseList.Add(gridColumn)
            Next
            ' The dictionary table is released once all columns have been built.
            dtDizionari.Dispose()
        End If

        Return BaseList

    End Function

    ''' <summary>
    ''' Recupera la struttura della griglia campi obbligatori della griglia
    ''' </summary>
    Private Function getGrigliaCampiObbligatoriList(IDGriglia As String, IDACL As String, NomeGriglia As String) As List(Of DrakeGridColumn)
        ' Holds one column for each required column defined on the grid's ACL.
        Dim BaseList As New List(Of DrakeGridColumn)
        Dim dtCampiObbligatori As DataTable

        ' Follows grid to ACL to columns and keeps only the columns whose campodb appears in the
        ' grid's comma-separated COLREQUIRED list, as split by Func_3iSplit. The WHERE conditions
        ' on ACL.id and COL.campodb drop any row the left joins left unmatched.
        Dim sql As String = $"select COL.* from TabGriglie GRI left join TabGriglieACL ACL on GRI.id=ACL.idGriglia left join TabGriglieColonne COL on ACL.id=COL.idACL where GRI.ID = '{If(IDGriglia, "").Replace("'", "''")}' And ACL.id = '{If(IDACL, "").Replace("'", "''")}' And COL.campodb in (select * from Func_3iSplit(GRI.COLREQUIRED,','))"

        SyncLock MyUtil
            dtCampiObbligatori = MyUtil.getDataTable(CommandType.Text, sql, "DettaglioCampiObbligatori", "WcfUtil.svc.vb r345", "", NomeGriglia)
        End SyncLock

        Dim classe As String = String.Empty
        Dim tooltip As String = String.Empty
        Dim tipologia As String = String.Empty
        Dim vspeciale As String = String.Empty
        Dim dtCampoObbligatorio As New DataTable

        For Each rowCampoObbligatorio As DataRow In dtCampiObbligatori.Rows
            ' A dotted campodb such as "vX.COD" is split into the table alias "vX" and the field
            ' code "COD". Only the first two parts are used.
            If rowCampoObbligatorio("campodb").ToString.Contains(".") Then
                Dim tableAlias As String = rowCampoObbligatorio("campodb").ToString.Split(".")(0)
                Dim campo As String = rowCampoObbligatorio("campodb").ToString.Split(".")(1)

                sql = "EXEC dbo.dsutility_getFieldInfoFromCodiceCampo @tableAlias = " + tableAlias.ToString + ", @tabella = '', @CodiceCampo = " + campo.ToString

                SyncLock MyUtil
                    dtCampoObbligatorio = MyUtil.getDataTable(CommandType.Text, sql, "dtInfoColObb", "WcfUtil.svc.vb r345", "", "")
                End SyncLock

                ' When the procedure returns a row, the class, tooltip and type come from the
                ' attribute's own dictionary entry.
                If Not dtCampoObbligatorio Is Nothing AndAlso dtCampoObbligatorio.Rows.Count > 0 Then
                    classe = dtCampoObbligatorio.Rows(0)("DescrizioneClasseAttributo").ToString
                    tooltip = dtCampoObbligatorio.Rows(0)("Etichetta").ToString
                    tipologia = dtCampoObbligatorio.Rows(0)("TIPOLOGIA").ToString
                End If
            Else
                ' A campodb without a dot is treated as a special column, with the fixed class
                ' "Colonna Speciale".
                classe = "Colonna Speciale"
                vspeciale = 1
                tipologia = rowCampoObbligatorio("TipoVisua") 'I campi speciali conservano il tipo nativo in TipoVisua
            End If

            ' Null database values fall back to empty strings. Every column from this query is
            ' built with enabled = False.
            Dim gridColumn = New DrakeGridColumn With {
                .campodb = If(Not IsDBNull(rowCampoObbligatorio("campodb")), rowCampoObbligatorio("campodb"), ""),
                .testoheader = If(Not IsDBNull(rowCampoObbligatorio("testoheader")), rowCampoObbligatorio("testoheader"), ""),
                .classe = classe,
                .tipologia = tipologia,
                .tipovisua = If(Not IsDBNull(rowCampoObbligatorio("tipovisua")), rowCampoObbligatorio("tipovisua"), ""),
                .widthcol = If(Not IsDBNull(rowCampoObbligatorio("widthcol")), rowCampoObbligatorio("widthcol"), ""),
                .visible = If(Not IsDBNull(rowCampoObbligatorio("visible")), rowCampoObbligatorio("visible"), ""),
                .display = If(Not IsDBNull(rowCampoObbligatorio("display")), rowCampoObbligatorio("display"), ""),
                .editable = If(Not IsDBNull(rowCampoObbligatorio("editable")), rowCampoObbligatorio("editable"), ""),
                .ordinamento = If(Not IsDBNull(rowCampoObbligatorio("ordinamento")), rowCampoObbligatorio("ordinamento"), ""),
                .filtro = If(Not IsDBNull(rowCampoObbligatorio("filtro")), rowCampoObbligatorio("filtro"), ""),
                .speciale = vspeciale,
                .formato = If(Not IsDBNull(rowCampoObbligatorio("formato")), rowCampoObbligatorio("formato"), ""),
                .enabled = False,
                .id = If(Not IsDBNull(rowCampoObbligatorio("id")), rowCampoObbligatorio("id"), ""),
                .fieldName = If(Not IsDBNull(rowCampoObbligatorio("fieldName")), rowCampoObbligatorio("fieldName"), ""),
                .tooltip = tooltip,
                .idACL = If(Not IsDBNull(rowCampoObbligatorio("idACL")), rowCampoObbligatorio("idACL"), "")
            }
            BaseList.Add(gridColumn)
        Next

        dtCampiObbligatori.Dispose()
        dtCampoObbligatorio.Dispose()

        Return BaseList
    End Function

    ''' <summary>
    ''' Recupera la struttura della griglia richieste
    ''' </summary>
    Private Function getGrigliaColonneList(IDGriglia As String, AuthUser As String, IDLingua As String) As List(Of DrakeGridColumn)
        ' Holds the configured columns of one ACL, in their stored ordine order.
        Dim BaseList As New List(Of DrakeGridColumn)
        Dim sql As String = String.Empty
        Dim dt As New DataTable, dtColonneGriglia As DataTable
        Dim classe As String = String.Empty
        Dim tooltip As String = String.Empty
        Dim tipologia As String = String.Empty
        Dim vspeciale As String = String.Empty


        ' The IDGriglia argument is matched against COL.idACL. Columns of deactivated attributes
        ' are excluded, matched as 'v' + TABELLA + '.' + CODICE (TABELLA "X" with CODICE "C" gives
        ' "vX.C"). fieldName comes back as '' when speciale is null or 1, and as '[' + campodb +
        ' ']' otherwise.
        sql = "SELECT COL.campodb, COL.campodbgroup, COL.display, COL.editable, COL.filtro, COL.id, COL.idACL, COL.ordinamento, COL.ordine, COL.testoheader, COL.tipovisua, COL.formato, COL.visible, COL.widthcol, CASE WHEN COALESCE (speciale, 1) = 1 THEN '' ELSE '[' + COL.campodb + ']' END AS fieldName FROM TabGriglieColonne AS COL LEFT OUTER JOIN TabGriglieTipoVisua ON COL.tipovisua = TabGriglieTipoVisua.Codice WHERE (COL.idACL = '" + If(IDGriglia, "").Replace("'", "''") + "') AND (COL.campodb NOT IN (SELECT 'v' + TABELLA + '.' + CODICE AS Expr1 FROM CRM_ATTRIBUTI WHERE (ATTIVATO = 0))) ORDER BY COL.ordine"


        SyncLock MyUtil
            dtColonneGriglia = MyUtil.getDataTable(CommandType.Text, sql, "ColonneGriglia", "WcfUtil.svc.vb r345", "", AuthUser)
        End SyncLock
        sql = String.Empty
        For Each rowColonnaGriglia As DataRow In dtColonneGriglia.Rows
            ' Dotted campodb values are looked up in the field dictionary. Undotted ones are
            ' special columns.
            If rowColonnaGriglia("campodb").ToString.Contains(".") Then

                ' Handles both plain and ambito-prefixed names. "vX.C" has 2 parts, so x = 0 and
                ' the alias is "vX". "A1.vX.C" has 3 parts, so x = 1 and the alias is again "vX",
                ' with "C" as the code.
                Dim x As Integer = IIf(rowColonnaGriglia("campodb").split(".").length = 2, 0, 1)
                Dim tableAlias As String = rowColonnaGriglia("campodb").ToString.Split(".")(0 + x)
                Dim campo As String = rowColonnaGriglia("campodb").ToString.Split(".")(1 + x)

                sql = "EXEC dbo.dsutility_getFieldInfoFromCodiceCampo @tableAlias = " + tableAlias.ToString + ", @tabella = '', @CodiceCampo = " + campo.ToString

                SyncLock MyUtil
                    dt = MyUtil.getDataTable(CommandType.Text, sql, "dtInfoCol", "WcfUtil.svc.vb r345", "", "")
                End SyncLock

                ' Unlike getGrigliaCampiObbligatoriList, a found row here sets classe to "Colonna
                ' Speciale" and uses DescrizioneClasseAttributo as the tooltip.
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    classe = "Colonna Speciale"
                    tooltip = dt.Rows(0)("DescrizioneClasseAttributo").ToString
                    tipologia = dt.Rows(0)("TIPOLOGIA").ToString
                End If
            Else
                classe = "Colonna Speciale"
                vspeciale = 1
                tipologia = rowColonnaGriglia("TipoVisua") 'I campi speciali conservano il tipo nativo in TipoVisua
            End If

            ' fieldName falls back to campodb when the query returned an empty string. With
            ' speciale 0 and campodb "vX.C", fieldName is "[vX.C]". With speciale 1 it is "vX.C".
            Dim gridColumn = New DrakeGridColumn With {
                .campodb = If(Not IsDBNull(rowColonnaGriglia("campodb")), rowColonnaGriglia("campodb"), ""),
                .campodbgroup = If(Not IsDBNull(rowColonnaGriglia("campodbgroup")), rowColonnaGriglia("campodbgroup"), ""),
                .display = If(Not IsDBNull(rowColonnaGriglia("display")), rowColonnaGriglia("display"), ""),
                .editable = If(Not IsDBNull(rowColonnaGriglia("editable")), rowColonnaGriglia("editable"), ""),
                .fieldName = If(IsDBNull(rowColonnaGriglia("fieldName")) OrElse String.IsNullOrEmpty(rowColonnaGriglia("fieldName")),
                    rowColonnaGriglia("campodb"),
                    rowColonnaGriglia("fieldName")),
                .filtro = If(Not IsDBNull(rowColonnaGriglia("filtro")), rowColonnaGriglia("filtro"), ""),
                .formato = If(Not IsDBNull(rowColonnaGriglia("formato")), rowColonnaGriglia("formato"), ""),
                .id = If(Not IsDBNull(rowColonnaGriglia("id")), rowColonnaGriglia("id"), ""),
                .idACL = If(Not IsDBNull(rowColonnaGriglia("idACL")), rowColonnaGriglia("idACL"), ""),
                .ordinamento = If(Not IsDBNull(rowColonnaGriglia("ordinamento")), rowColonnaGriglia("ordinamento"), ""),
                .ordine = If(Not IsDBNull(rowColonnaGriglia("ordine")), rowColonnaGriglia("ordine"), ""),
                .testoheader = If(Not IsDBNull(rowColonnaGriglia("testoheader")), rowColonnaGriglia("testoheader"), ""),
                .tipovisua = If(Not IsDBNull(rowColonnaGriglia("tipovisua")), rowColonnaGriglia("tipovisua"), ""),
                .visible = If(Not IsDBNull(rowColonnaGriglia("visible")), rowColonnaGriglia("visible"), ""),
                .widthcol = If(Not IsDBNull(rowColonnaGriglia("widthcol")), rowColonnaGriglia("widthcol"), "")
            }
            ' Class, special flag, type and tooltip are set after the initializer, from the values
            ' worked out by the branch above.
            gridColumn.classe = classe.ToString
            gridColumn.speciale = vspeciale
            gridColumn.tipologia = tipologia
            gridColumn.tooltip = tooltip

            BaseList.Add(gridColumn)
        Next

        ' Both the last lookup table and the column table are released before returning.
        dt.Dispose()
        dtColonneGriglia.Dispose()

        Return BaseList

    End Function
#End Region
End Class
