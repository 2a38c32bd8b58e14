Imports General
Imports System.ServiceModel.Activation
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Wcf_WsClasses
Imports URLManager
Imports SchedulerManager
Imports System.Web.Script.Serialization
Imports CrystalDecisions.CrystalReports.Engine
Imports General.ReportDesigner
Imports WebReportPrint
Imports System.IO
Imports System.Web
Imports CrystalDecisions.Shared
Imports Twilio
Imports Twilio.Types
Imports System.Web.Hosting
Imports System.Runtime.Caching
Imports Newtonsoft.Json

Partial Public Class WcfUXManager
    Implements IWcfUXManager

    ''' <summary>
    ''' Builds the grid toolbar as a JSON array of DrakeToolbarItem menus, in this order: Azioni,
    ''' Viste, Esporta, Filtra, Gestione Liste. Each item's Action and Visibility are strings that
    ''' the client evaluates. Returns Nothing when the SID does not resolve to a user, before any
    ''' query runs.
    ''' </summary>
    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetGridToolbarUX", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetGridToolbarUX(UserSID As String, Ambito As String, IdGriglia As String, VisuaTab As String, VisuaSkd As String) As String Implements IWcfUXManager.GetGridToolbarUX

        ' Every query below filters on this user's USER_ID, USER_GRUPPO and USER_DOMINIO, so the
        ' user has to be resolved first.
        Dim User As Utente = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If User Is Nothing Then
            Return Nothing
        End If

        Dim MapToolbar As New List(Of DrakeToolbarItem)

        ' Azioni starts with seven fixed entries. The three delete entries form a toggle on
        ' menuToolbar.deleting: "Avvia" shows only while it is false, and "Conferma"/"Annulla"
        ' only while it is true. "Annulla" calls handleDeleting() again, the same action as
        ' "Avvia".
        Dim Actions As New DrakeToolbarItem With {.Title = "Azioni", .Action = "", .Icon = "glyphicon glyphicon-star", .Children = New List(Of DrakeToolbarItem)}
        Dim Nuovo As New DrakeToolbarItem With {.Title = "Nuovo", .Action = "handleNew()", .Icon = "glyphicon glyphicon-plus", .Children = New List(Of DrakeToolbarItem), .Visibility = "menuToolbar.list[menuToolbar.current].scope.context.allowNew"}
        Actions.Children.Add(Nuovo)
        Dim CheckDoppi As New DrakeToolbarItem With {.Title = "Rileva Duplicati", .Action = "handleDuplicate()", .Icon = "glyphicon glyphicon-check", .Children = New List(Of DrakeToolbarItem), .Visibility = "menuToolbar.list[menuToolbar.current].scope.context.allowDuplicates"}
        Actions.Children.Add(CheckDoppi)
        Dim Excel As New DrakeToolbarItem With {.Title = "Editor Veloce", .Action = "handleExcel()", .Icon = "glyphicon glyphicon-list-alt", .Children = New List(Of DrakeToolbarItem), .Visibility = "menuToolbar.list[menuToolbar.current].scope.context.allowEdit"}
        Actions.Children.Add(Excel)
        Dim Aggiorna As New DrakeToolbarItem With {.Title = "Aggiorna", .Action = "handleRefresh()", .Icon = "glyphicon glyphicon-refresh", .Children = New List(Of DrakeToolbarItem)}
        Actions.Children.Add(Aggiorna)
        Dim EliminaMassivo As New DrakeToolbarItem With {.Title = "Avvia Eliminazione Massiva", .Action = "handleDeleting()", .Icon = "glyphicon glyphicon-trash", .Children = New List(Of DrakeToolbarItem), .Visibility = "!menuToolbar.deleting"}
        Actions.Children.Add(EliminaMassivo)
        Dim EliminaMassivoConfirm As New DrakeToolbarItem With {.Title = "Conferma Eliminazione Massiva", .Action = "handleConfirmDelete()", .Icon = "glyphicon glyphicon-trash", .Children = New List(Of DrakeToolbarItem), .Visibility = "menuToolbar.deleting"}
        Actions.Children.Add(EliminaMassivoConfirm)
        Dim EliminaMassivoAnnulla As New DrakeToolbarItem With {.Title = "Annulla Eliminazione Massiva", .Action = "handleDeleting()", .Icon = "glyphicon glyphicon-arrow-left", .Children = New List(Of DrakeToolbarItem), .Visibility = "menuToolbar.deleting"}
        Actions.Children.Add(EliminaMassivoAnnulla)

        ' Doubling single quotes keeps IdGriglia inside the quoted literal. Only custom buttons
        ' that have an AzioneUX are loaded, and each one is appended after the fixed entries.
        Dim sql1 As String = "SELECT Testo, AzioneUX FROM TabGrigliaCustomButtons WHERE IdGriglia = '" & Replace(IdGriglia.ToString(), "'", "''") & "' " &
            "AND AzioneUX IS NOT NULL AND "
        sql1 += "("
        ' Taken together, the four OR branches show a button when domini, gruppi and utenti are
        ' all empty or NULL, or when any one of those lists names the user. The commas added
        ' around each column let a LIKE match whole list entries: user 42 matches utenti "7,42,9"
        ' through ",7,42,9," LIKE "%,42,%", but not "142".
        sql1 += "(COALESCE(domini, '') = '' AND COALESCE(gruppi, '') = '' AND COALESCE(utenti, '') = '') OR"
        sql1 += "(COALESCE(domini, '') = '' AND COALESCE(gruppi, '') = '' AND ','+utenti+',' LIKE '%," & User.USER_ID.ToString & ",%') OR"
        sql1 += "(COALESCE(domini, '') = '' AND (','+gruppi+',' LIKE '%," & User.USER_GRUPPO.ToString & ",%' OR ','+utenti+',' LIKE '%," & User.USER_ID.ToString & ",%')) OR"
        sql1 += "(','+domini+',' LIKE '%," & User.USER_DOMINIO.ToString & ",%' OR ','+gruppi+',' LIKE '%," & User.USER_GRUPPO.ToString & ",%' OR ','+utenti+',' LIKE '%," & User.USER_ID.ToString & ",%')"
        sql1 += ")"

        ' The row's Testo becomes the item title and AzioneUX becomes the client action. Every
        ' custom button gets the star icon.
        Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, sql1, "dtButtons", "WcfUtil.svc.vb r345", , User.USER_ID)
        For Each row In dt.Rows
            Dim customToolbar As New DrakeToolbarItem With {.Title = row("Testo"), .Action = row("AzioneUX"), .Icon = "glyphicon glyphicon-star", .Children = New List(Of DrakeToolbarItem)}
            Actions.Children.Add(customToolbar)
        Next
        MapToolbar.Add(Actions)

        ' GetGridACL returns a JSON list of views for this Ambito and the user's domain. The same
        ' deserialized list feeds both the Viste menu and the Esporta menu, so the two menus
        ' always show the same views in the same order.
        Dim views As List(Of DrakeVisualizzazione) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of DrakeVisualizzazione))(GetGridACL(UserSID, Ambito, "", User.USER_DOMINIO))
        Dim VisualizzaToolbar As New DrakeToolbarItem With {.Title = "Viste", .Action = "", .Icon = "glyphicon glyphicon-th", .Children = New List(Of DrakeToolbarItem)}
        Dim GestisciViste As New DrakeToolbarItem With {.Title = "Gestione Colonne Griglie", .Action = "manageViews()", .Icon = "glyphicon glyphicon-list-alt lnk", .Children = New List(Of DrakeToolbarItem)}
        VisualizzaToolbar.Children.Add(GestisciViste)
        For Each view In views
            ' CheckField "idacl" and CheckId pair each view entry with its numeric id. For
            ' example, view 5 gives Action "applyView(5)" and CheckId "5".
            Dim customToolbar As New DrakeToolbarItem With {.Title = view.Descrizione, .Action = "applyView(" & view.id.ToString() & ")", .Icon = "glyphicon glyphicon-new-window", .Children = New List(Of DrakeToolbarItem), .CheckField = "idacl", .CheckId = view.id.ToString()}
            VisualizzaToolbar.Children.Add(customToolbar)
        Next
        MapToolbar.Add(VisualizzaToolbar)

        Dim StampeToolbar As New DrakeToolbarItem With {.Title = "Esporta", .Action = "", .Icon = "glyphicon glyphicon-cloud-download", .Children = New List(Of DrakeToolbarItem)}
        For Each view In views
            ' Ambito goes into the client call as it is, between single quotes. For example, view
            ' 5 with Ambito "X" gives "export(5, 'X')".
            Dim customToolbar As New DrakeToolbarItem With {.Title = view.Descrizione, .Action = "export(" & view.id.ToString() & ", '" & Ambito & "')", .Icon = "glyphicon glyphicon-download-alt", .Children = New List(Of DrakeToolbarItem)}
            StampeToolbar.Children.Add(customToolbar)
        Next
        MapToolbar.Add(StampeToolbar)

        Dim FiltraToolbar As New DrakeToolbarItem With {.Title = "Filtra", .Action = "", .Icon = "glyphicon glyphicon-search", .Children = New List(Of DrakeToolbarItem)}
        Dim GestisciRicerche As New DrakeToolbarItem With {.Title = "Gestione Ricerche", .Action = "manageSearches()", .Icon = "glyphicon glyphicon-search", .Children = New List(Of DrakeToolbarItem)}
        FiltraToolbar.Children.Add(GestisciRicerche)
        ' Lists saved searches for this Ambito with ListaDefault=0 and TypeRic 0 or 1. Estendi
        ' sets who sees each search: 1 means everyone, 0 means only the owner in IdUtente, and 2
        ' means users whose domain appears in IdDomini. Unlike the button query, IdDomini is not
        ' padded with commas here, so the stored value must carry its own commas. Domain 3 matches
        ' ",3,7," but not "3,7".
        sql1 = "SELECT CRM_LISTERICERCHE.* FROM CRM_LISTERICERCHE  WHERE VisuaTab ='" & Replace(Ambito, "'", "''") & "' AND ListaDefault=0 AND (TypeRic = 0 OR TypeRic = 1) AND (Estendi = 1 OR (Estendi = 0 AND IdUtente=" & User.USER_ID.ToString & ") OR (Estendi =2 AND IdDomini like('%," & User.USER_DOMINIO.ToString & ",%')))"
        dt = MyUtil.getDataSet(CommandType.Text, sql1, "ListeConsolidate", "Griglia.ascx.vb R.1175", , User.USER_ID).Tables("ListeConsolidate")
        For Each row As DataRow In dt.Rows
            ' Each search becomes applySearch(Id), tagged with CheckField "idsearches" so the
            ' client can pair the entry with that id.
            Dim customToolbar As New DrakeToolbarItem With {.Title = row("NomeRicerca"), .Action = "applySearch(" & row("Id").ToString() & ")", .Icon = "glyphicon glyphicon-new-window", .Children = New List(Of DrakeToolbarItem), .CheckField = "idsearches", .CheckId = row("Id").ToString()}
            FiltraToolbar.Children.Add(customToolbar)
        Next

        MapToolbar.Add(FiltraToolbar)

        Dim ListeToolbar As New DrakeToolbarItem With {.Title = "Gestione Liste", .Action = "", .Icon = "glyphicon glyphicon-list", .Children = New List(Of DrakeToolbarItem)}
        ' Same visibility rules as the Filtra query, but TypeRic must be 0 or 4. The inner join
        ' keeps only lists whose VisuaTab equals a TabGriglie.menugriglia matching Ambito. Each
        ' row becomes a setStaticSearch(Id) entry under "idstaticsearch".
        sql1 = "SELECT CRM_LISTERICERCHE.* FROM CRM_LISTERICERCHE INNER JOIN TabGriglie ON CRM_LISTERICERCHE.VisuaTab = TabGriglie.menugriglia WHERE menugriglia='" & Replace(Ambito, "'", "''") & "' AND ListaDefault=0 AND (TypeRic = 0 OR TypeRic = 4) AND (Estendi = 1 OR (Estendi = 0 AND IdUtente=" & User.USER_ID.ToString & ") OR (Estendi =2 AND IdDomini like('%," & User.USER_DOMINIO.ToString & ",%')))"
        dt = MyUtil.getDataSet(CommandType.Text, sql1, "ListeConsolidate", "Griglia.ascx.vb R.1175", , User.USER_ID).Tables("ListeConsolidate")
        For Each row As DataRow In dt.Rows
            Dim customToolbar As New DrakeToolbarItem With {.Title = row("NomeRicerca"), .Action = "setStaticSearch(" & row("Id").ToString() & ")", .Icon = "glyphicon glyphicon-pencil", .Children = New List(Of DrakeToolbarItem), .CheckField = "idstaticsearch", .CheckId = row("Id").ToString()}
            ListeToolbar.Children.Add(customToolbar)
        Next
        MapToolbar.Add(ListeToolbar)

        ' The nested Children lists serialize as nested JSON arrays. An empty menu still appears,
        ' with an empty Children array.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(MapToolbar)

    End Function

    ''' <summary>
    ''' Map version of the toolbar. Azioni holds only "Around Me", with no views, export or custom
    ''' buttons. The Filtra and Gestione Liste menus are built with the same queries and actions as
    ''' in GetGridToolbarUX, so a change to those rules has to be made in both methods.
    ''' </summary>
    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetMapToolbarUX", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetMapToolbarUX(UserSID As String, Ambito As String, IdGriglia As String, VisuaTab As String, VisuaSkd As String) As String Implements IWcfUXManager.GetMapToolbarUX

        Dim User As Utente = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If User Is Nothing Then
            Return Nothing
        End If

        Dim MapToolbar As New List(Of DrakeToolbarItem)

        Dim Actions As New DrakeToolbarItem With {.Title = "Azioni", .Action = "", .Icon = "glyphicon glyphicon-star", .Children = New List(Of DrakeToolbarItem)}
        Dim aroundMe As New DrakeToolbarItem With {.Title = "Around Me", .Action = "handleAroundMe()", .Icon = "glyphicon glyphicon-screenshot", .Children = New List(Of DrakeToolbarItem)}
        Actions.Children.Add(aroundMe)
        MapToolbar.Add(Actions)

        Dim FiltraToolbar As New DrakeToolbarItem With {.Title = "Filtra", .Action = "", .Icon = "glyphicon glyphicon-search", .Children = New List(Of DrakeToolbarItem)}
        Dim GestisciRicerche As New DrakeToolbarItem With {.Title = "Gestione Ricerche", .Action = "manageSearches()", .Icon = "glyphicon glyphicon-search", .Children = New List(Of DrakeToolbarItem)}
        FiltraToolbar.Children.Add(GestisciRicerche)
        ' Same saved-search query as the grid toolbar: ListaDefault=0, TypeRic 0 or 1, and Estendi
        ' visibility checked against this user's id and domain.
        Dim sql1 As String = "SELECT CRM_LISTERICERCHE.* FROM CRM_LISTERICERCHE  WHERE VisuaTab ='" & Replace(Ambito, "'", "''") & "' AND ListaDefault=0 AND (TypeRic = 0 OR TypeRic = 1) AND (Estendi = 1 OR (Estendi = 0 AND IdUtente=" & User.USER_ID.ToString & ") OR (Estendi =2 AND IdDomini like('%," & User.USER_DOMINIO.ToString & ",%')))"
        Dim dt As DataTable = MyUtil.getDataSet(CommandType.Text, sql1, "ListeConsolidate", "Griglia.ascx.vb R.1175", , User.USER_ID).Tables("ListeConsolidate")
        For Each row As DataRow In dt.Rows
            Dim customToolbar As New DrakeToolbarItem With {.Title = row("NomeRicerca"), .Action = "applySearch(" & row("Id").ToString() & ")", .Icon = "glyphicon glyphicon-new-window", .Children = New List(Of DrakeToolbarItem), .CheckField = "idsearches", .CheckId = row("Id").ToString()}
            FiltraToolbar.Children.Add(customToolbar)
        Next

        MapToolbar.Add(FiltraToolbar)

        Dim ListeToolbar As New DrakeToolbarItem With {.Title = "Gestione Liste", .Action = "", .Icon = "glyphicon glyphicon-list", .Children = New List(Of DrakeToolbarItem)}
        ' Same static-list query as the grid toolbar, joined to TabGriglie on menugriglia and
        ' limited to TypeRic 0 or 4.
        sql1 = "SELECT CRM_LISTERICERCHE.* FROM CRM_LISTERICERCHE INNER JOIN TabGriglie ON CRM_LISTERICERCHE.VisuaTab = TabGriglie.menugriglia WHERE menugriglia='" & Replace(Ambito, "'", "''") & "' AND ListaDefault=0 AND (TypeRic = 0 OR TypeRic = 4) AND (Estendi = 1 OR (Estendi = 0 AND IdUtente=" & User.USER_ID.ToString & ") OR (Estendi =2 AND IdDomini like('%," & User.USER_DOMINIO.ToString & ",%')))"
        dt = MyUtil.getDataSet(CommandType.Text, sql1, "ListeConsolidate", "Griglia.ascx.vb R.1175", , User.USER_ID).Tables("ListeConsolidate")
        For Each row As DataRow In dt.Rows
            Dim customToolbar As New DrakeToolbarItem With {.Title = row("NomeRicerca"), .Action = "setStaticSearch(" & row("Id").ToString() & ")", .Icon = "glyphicon glyphicon-pencil", .Children = New List(Of DrakeToolbarItem), .CheckField = "idstaticsearch", .CheckId = row("Id").ToString()}
            ListeToolbar.Children.Add(customToolbar)
        Next
        MapToolbar.Add(ListeToolbar)

        Return Newtonsoft.Json.JsonConvert.SerializeObject(MapToolbar)

    End Function

    ''' <summary>
    ''' Returns the key values stored in a list's XML file, taken as the first column of the file's
    ''' first table. It returns Nothing when the user is unknown, when Id is not a Long, when no
    ''' CRM_LISTERICERCHE row matches, or when TypeRic is not 0. It returns an empty array when the
    ''' file holds no table.
    ''' </summary>
    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetRicercaConsolidata", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetRicercaConsolidata(UserSID As String, Id As String) As String() Implements IWcfUXManager.GetRicercaConsolidata
        Dim User As Utente = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If User Is Nothing Then
            Return Nothing
        End If
        Dim Result() As String = Nothing
        Dim IdNum As Long
        ' TryParse keeps Id numeric before it is concatenated into the query. Text such as "abc"
        ' returns Nothing without querying.
        If Not Long.TryParse(Id, IdNum) Then
            Return Result
        End If
        Dim dtfiltro As DataTable = MyUtil.getDataTable(System.Data.CommandType.Text, "SELECT TypeRic, XMLFile, Filtro FROM CRM_LISTERICERCHE WHERE Id = " & IdNum.ToString(), "dtFiltro", "SqlParser.vb")
        If dtfiltro IsNot Nothing AndAlso dtfiltro.Rows.Count > 0 Then
            ' Only TypeRic 0 has a case here. Any other type falls through and leaves Result as
            ' Nothing.
            Select Case dtfiltro.Rows(0)("TypeRic")
                Case 0
                    Dim xmlFile = dtfiltro.Rows(0)("XMLFile")
                    Dim dstXML As New DataSet
                    ' The path is plain string concatenation, so GUIRicPath must end with a
                    ' separator. A file that is missing or unreadable throws out of this method,
                    ' because there is no Try here.
                    dstXML.ReadXml(GridSettings.GUIRicPath + xmlFile) 'leggiamo solo il file XML

                    ' Every row contributes its first column as text. A file with rows 12 and 15
                    ' yields {"12","15"}.
                    If dstXML.Tables.Count = 0 Then Result = New String() {} Else Result = (From r As DataRow In dstXML.Tables(0) Select Valore = r(0).ToString()).ToArray()
            End Select
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Adds or removes the comma-separated keys in IdRow in the XML file of list IdList. It then
    ''' rereads the file through GetRicercaConsolidata, so the caller gets the list's updated
    ''' contents. Add goes through CBool, so text such as "True" or "1" is accepted, and non-boolean
    ''' text throws before either Try block.
    ''' </summary>
    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/ToggleInRicercaConsolidata", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function ToggleInRicercaConsolidata(UserSID As String, IdRow As String, IdList As String, Add As String) As String() Implements IWcfUXManager.ToggleInRicercaConsolidata
        Dim User As Utente = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If User Is Nothing Then
            Return Nothing
        End If
        If CBool(Add) = True Then
            Dim strEliminati As String = ""
            Dim FileName As String, Campochiave As String
            Dim dstXML = New DataSet
            Dim ConsSql As String
            Dim Esiste As Boolean = False
            ' Points MyUtil at the data connection and database type from GridSettings before the
            ' scalar query reads the file name.
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData
            ' Any failure inside this block is logged and swallowed, and the file is not written.
            ' That includes a non-numeric IdList in Long.Parse, a missing file or a missing "XML"
            ' table. The final GetRicercaConsolidata call still runs; for a non-numeric IdList it
            ' returns Nothing.
            Try
                '--Preleviamo il nome del file XML associato a quella Lista consolidata
                ConsSql = "SELECT XMLFile FROM CRM_LISTERICERCHE WHERE Id=" & Long.Parse(IdList).ToString
                FileName = MyUtil.QueryScalar(CommandType.Text, ConsSql, "WSListe.vb R.28", "WCF")
                Campochiave = "CRM_CHIAVETAB" 'Campochiave dell'ambito associato alla lista
                ' XmlReadMode.Auto uses the schema that WriteXml stored on the previous save, so
                ' the CRM_CHIAVETAB column is restored.
                dstXML.ReadXml(GridSettings.GUIRicPath + FileName, System.Data.XmlReadMode.Auto) 'leggiamo solo il file XML

                '---1---Controllo se esiste la tabella dei dati consolidati "XML" altrimenti la Creo
                If dstXML.Tables.Count <= 0 Then
                    ' For a list that has no data yet, this creates the table named "XML" with one
                    ' key column. Later steps rely on both Tables(0) and Tables("XML") finding
                    ' this table.
                    Dim uniquetable As New DataTable
                    Dim uniquecolumn As New DataColumn
                    uniquetable.TableName = "XML"
                    uniquecolumn.ColumnName = Campochiave.ToUpper 'campo chiave
                    uniquetable.Columns.Add(uniquecolumn)
                    dstXML.Tables.Add(uniquetable)
                End If

                '---2---Ciclo di inserimento dei nuovi dati, gestito per recuperare più in fretta tutti i dati
                Dim IdCod As String
                ' IdRow is split on commas, so "12,15" adds keys "12" and "15". An empty IdRow
                ' splits into one empty string, which is then handled like any other key.
                For Cont As Integer = 0 To IdRow.Split(",").Count - 1
                    IdCod = IdRow.Split(",")(Cont)
                    ' The new row is only filled here. It joins the table only if the scan below
                    ' finds no row with the same key, so a key already present is never written
                    ' twice.
                    Dim NewRow = dstXML.Tables(0).NewRow
                    NewRow(0) = IdCod
                    '---Verifichiamo che non sia già presente nella Lista e che comunque non sia stato appena eliminato dall'utente
                    For i As Integer = 0 To dstXML.Tables(0).Rows.Count - 1
                        ' This scan also sees rows added earlier in this loop. For IdRow "12,12",
                        ' the second "12" finds the first and is skipped.
                        If dstXML.Tables(0).Rows(i).Item(Campochiave) = IdCod Then
                            Esiste = True
                        End If
                    Next
                    If Esiste = False Then
                        dstXML.Tables(0).Rows.Add(NewRow)
                    Else
                        ' Resets the flag so the next key starts its own scan with Esiste False.
                        Esiste = False
                    End If
                Next
                '---3---
                '--Toglie tutte le colonne non utili dal datasett-dell'XML
                For ContClCanc2 As Integer = dstXML.Tables("XML").Columns.Count - 1 To 0 Step -1
                    ' Columns are walked from last to first so that removing one does not shift
                    ' the ones not yet visited. Only CRM_CHIAVETAB survives, compared
                    ' case-insensitively, which keeps each saved file to a single key column.
                    If dstXML.Tables("XML").Columns(ContClCanc2).ColumnName.ToUpper <> Campochiave.ToUpper Then
                        dstXML.Tables("XML").Columns.Remove(dstXML.Tables("XML").Columns(ContClCanc2).ColumnName)
                    End If
                Next
                '--Aggiorniamo il file
                dstXML.WriteXml(GridSettings.GUIRicPath + FileName, System.Data.XmlWriteMode.WriteSchema)

            Catch ex As Exception
                ' The error is logged with the context of the add operation. Nothing is rethrown,
                ' so the caller only sees the list as it is now on disk.
                MyUtil.ScriviLog(General.General.MessageType.Errore, "Aggiunta record tramite WS attraverso i check nella Griglia", "ERRORE nel procedimento di inserimento dei record nella lista consolidata: " & ex.Message, "WSListe.vb R.66", "WCF", "AddRecordListe_Consolidate")
            End Try
        Else
            ' Removal branch. It reads the same file, removes every row matching each key in
            ' IdRow, trims the columns the same way, and saves.
            Dim strEliminati As String = ""
            Dim FileName As String, Campochiave As String
            Dim dstXML = New DataSet
            Dim ConsSql As String
            Dim Esiste As Boolean = False
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData

            Try
                '--Preleviamo il nome del file XML associato a quella Lista consolidata
                ConsSql = "SELECT XMLFile FROM CRM_LISTERICERCHE WHERE Id=" & Long.Parse(IdList).ToString
                FileName = MyUtil.QueryScalar(CommandType.Text, ConsSql, "Griglia.ascx.vb R.1860", "WCF")
                Campochiave = "CRM_CHIAVETAB" 'Campochiave dell'ambito associato alla lista
                dstXML.ReadXml(GridSettings.GUIRicPath + FileName, System.Data.XmlReadMode.Auto) 'leggiamo solo il file XML
                For Cont As Integer = 0 To IdRow.Split(",").Count - 1
                    Dim IdCod = IdRow.Split(",")(Cont)
                    '---Verifichiamo che non sia già presente nella Lista
                    Dim i As Integer = dstXML.Tables(0).Rows.Count - 1
                    Try
                        For ii As Integer = i To 0 Step -1
                            ' The RowState check comes first because reading a field of a row
                            ' marked Deleted throws. With the check, a row already removed for an
                            ' earlier key in IdRow is not read again.
                            If dstXML.Tables(0).Rows(ii).RowState <> DataRowState.Deleted AndAlso dstXML.Tables(0).Rows(ii).Item(Campochiave) = IdCod Then
                                dstXML.Tables(0).Rows(ii).Delete()
                                i = i - 1
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                Next

                ' Drops every column except the key column before saving, in the same way as the
                ' add branch.
                For ContClCanc2 As Integer = dstXML.Tables("XML").Columns.Count - 1 To 0 Step -1
                    If dstXML.Tables("XML").Columns(ContClCanc2).ColumnName.ToUpper <> Campochiave.ToUpper Then
                        dstXML.Tables("XML").Columns.Remove(dstXML.Tables("XML").Columns(ContClCanc2).ColumnName)
                    End If
                Next

                ' WriteSchema stores the schema together with the data so later reads restore the
                ' key column. Rows marked Deleted are not written, which makes the removals
                ' permanent.
                dstXML.WriteXml(GridSettings.GUIRicPath + FileName, System.Data.XmlWriteMode.WriteSchema)
            Catch ex As Exception
                ' A failure is logged with the context of the delete operation and swallowed. The
                ' method still returns the list as it is now on disk.
                MyUtil.ScriviLog(General.General.MessageType.Errore, "Eliminazione record tramite WS attraverso i check nell Griglia", "ERRORE nel procedimento di cancellazione dei record nella lista consolidata: " + ex.Message, "WSListe.vb R.118", "WCF", "DelRecordListe_Consolidate")
            End Try

        End If

        ' The add and remove paths both end here, so the caller always receives the result of
        ' GetRicercaConsolidata for IdList.
        Return Me.GetRicercaConsolidata(UserSID, IdList)
    End Function

    ''' <summary>
    ''' Fetches the requested Fields of the record identified by Key in Ambito through
    ''' wcfUtility.GetDatiByFields. The rows are converted to a list of Hashtable and serialized to
    ''' JSON. Returns Nothing for an unknown user or when no row comes back.
    ''' </summary>
    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetDatiSchedaUX", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiSchedaUX(UserSID As String, Ambito As String, Fields As List(Of String), Key As String) As String Implements IWcfUXManager.GetDatiSchedaUX

        Dim User As Utente = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If User Is Nothing Then
            Return Nothing
        End If
        Dim jSON As JavaScriptSerializer = New JavaScriptSerializer()
        ' The serializer's length cap is raised to Int32.MaxValue so that records with large
        ' fields do not exceed the default maximum JSON length during Serialize.
        jSON.MaxJsonLength = System.Int32.MaxValue
        Dim result As DataTable = wcfUtility.GetDatiByFields(UserSID, Ambito, Fields, "", 0, 0, Key, False, "", False, True)
        ' A result with no rows returns Nothing instead of an empty JSON array, so callers must
        ' test for a missing value rather than for an empty list.
        If result.Rows.Count > 0 Then
            Dim data As List(Of Hashtable) = wcfUtility.ConvertDataTableToHashTable(result, True)
            Return jSON.Serialize(data)
        Else
            Return Nothing
        End If

    End Function

End Class
