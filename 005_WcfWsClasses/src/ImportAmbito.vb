Imports System.IO
Imports OfficeOpenXml

''' <summary>
''' Imports one Excel worksheet, passed as Base64, into records of an ambito. StartTask stores the
''' request in fields, and Process checks the sheet's headers against the grid columns configured
''' for the ACL. Process then saves each data row through Schede.saveDataField, while Counter and
''' Tot report progress.
''' </summary>
Public Class ImportAmbito
    ''' <summary>
    ''' These are the settings and the shared data utility. init builds every service helper below
    ''' from them; Schede and WcfUtility take the client, server and GUI URL instead of the utility.
    ''' </summary>
    Private GridSettings As General.ParamGriglie
    Private MyUtil As General.General
    Private wsLogin As Login
    Private wsUtility As InternalUtility
    Private wsAttributi As Attributi
    Private wsGriglie As Griglie
    Private wsSchede As Schede
    Private wcfUtil As WcfUtility

    ''' <summary>
    ''' Builds its own settings and utility; init then sets the connection again from the same
    ''' settings.
    ''' </summary>
    Public Sub New()
        GridSettings = New General.ParamGriglie()
        MyUtil = New General.General(GridSettings)
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        init()
    End Sub
    ''' <summary>
    ''' Reuses the caller's objects. init overwrites the passed utility's ConnectionString and
    ''' DataBase with the values from grdstt, so the caller's utility object is changed as well.
    ''' </summary>
    Public Sub New(grdstt As General.ParamGriglie, util As General.General)
        GridSettings = grdstt
        MyUtil = util

        init()
    End Sub

    ''' <summary>
    ''' Must run after GridSettings and MyUtil are assigned, because every helper is created from
    ''' them.
    ''' </summary>
    Private Sub init()
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        wsLogin = New Login(GridSettings, MyUtil)
        wsAttributi = New Attributi(GridSettings, MyUtil)
        wsGriglie = New Griglie(GridSettings, MyUtil)
        wsUtility = New InternalUtility(GridSettings, MyUtil)
        wsSchede = New Schede(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
        wcfUtil = New WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
    End Sub

    Protected _save As Boolean = False
    Public Property Save() As Boolean
        Get
            Return (_save)
        End Get
        Set(ByVal Value As Boolean)
            _save = Value
        End Set
    End Property

    ''' <summary>
    ''' The fields below are filled by StartTask and read by Process. Calling Process on its own
    ''' leaves them at their initial values, such as IdAcl 0 and an empty Ambito.
    ''' </summary>
    Protected _usersid As String = ""
    Public ReadOnly Property UserSid() As String
        Get
            Return (_usersid)
        End Get
    End Property

    Protected _importXls As String = ""
    Public ReadOnly Property ImportXls() As String
        Get
            Return (_importXls)
        End Get
    End Property

    Protected _ambito As String = ""
    Public ReadOnly Property Ambito() As String
        Get
            Return (_ambito)
        End Get
    End Property

    Protected _modulo As String = ""
    Public ReadOnly Property Modulo() As String
        Get
            Return (_modulo)
        End Get
    End Property

    Protected _idacl As Integer = 0
    Public ReadOnly Property IdAcl() As Integer
        Get
            Return (_idacl)
        End Get
    End Property

    Protected _drpMode As String = ""
    Public ReadOnly Property DrpMode() As String
        Get
            Return (_drpMode)
        End Get
    End Property

    Protected _NomeTab As String = Nothing
    Public ReadOnly Property NomeTab() As String
        Get
            Return (_NomeTab)
        End Get
    End Property

    ''' <summary>
    ''' Rows saved so far. It is incremented after each saveDataField call and never reset, so it
    ''' keeps growing across imports on the same instance.
    ''' </summary>
    Protected _counter As Integer = 0
    Public ReadOnly Property Counter() As Integer
        Get
            Return (_counter)
        End Get
    End Property

    ''' <summary>
    ''' Number of data rows, set before the row loop to the sheet's last row minus 2, because data
    ''' starts at row 3.
    ''' </summary>
    Protected _tot As Integer = 0
    Public ReadOnly Property Tot() As Integer
        Get
            Return (_tot)
        End Get
    End Property

    ''' <summary>
    ''' Does nothing in this class; once started, an import runs until it ends or fails.
    ''' </summary>
    Public Overridable Sub StopTask()

    End Sub

    ''' <summary>
    ''' Converts a zero-based column index to Excel letters. For example, 0 gives "A" and 25 gives
    ''' "Z". For 26 the prefix is 1, giving GetExcelColumn(0) &amp; "A" = "AA". For 702 the prefix
    ''' is 27, giving "AA" &amp; "A" = "AAA".
    ''' </summary>
    Public Shared Function GetExcelColumn(index As Integer) As String
        Dim prefixIndex As Integer = index \ 26
        If (prefixIndex > 0) Then
            ' Subtracting 1 from the prefix makes the leading letters start at "A", since there is
            ' no blank digit.
            Return GetExcelColumn(prefixIndex - 1) + Chr(index Mod 26 + 65).ToString()
        End If
        Return Chr(index + 65).ToString()
    End Function

    ''' <summary>
    ''' Walks up from the sheet's dimension end until a row has any cell with non-empty text, so
    ''' trailing rows with no text are ignored. It returns 0 when every row is blank.
    ''' </summary>
    Private Function GetLastUsedRow(sheet As ExcelWorksheet) As Integer
        Dim row = sheet.Dimension.End.Row
        While (row >= 1)
            Dim range = sheet.Cells(row, 1, row, sheet.Dimension.End.Column)
            If (range.Any(Function(c) Not String.IsNullOrEmpty(c.Text))) Then
                Exit While
            End If
            row -= 1
        End While
        Return row
    End Function

    ''' <summary>
    ''' Entry point. It stores the parameters in the fields Process reads, resolves the module from
    ''' the ambito, and awaits Process. The returned list holds one string: empty on success, or the
    ''' error message.
    ''' </summary>
    Public Async Function StartTask(usersid As String, importXls As String, ambito As String, idacl As Integer, drpmode As String, NomeTab As String) As Task(Of List(Of String))
        _usersid = usersid
        _importXls = importXls
        _ambito = ambito
        ' The module is used by Process for the field list and for the extended table name.
        _modulo = WcfUtility.getModuloByAmbito(ambito, GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
        _idacl = idacl
        _drpMode = drpmode
        _NomeTab = NomeTab

        Dim result As List(Of String) = Await Process(importXls)
        Return result
    End Function
    ''' <summary>
    ''' Runs the whole import on a thread-pool task. The inner function returns "" after the last
    ''' row, or an error text at the first caught failure, and that string is wrapped in the
    ''' returned list.
    ''' </summary>
    Public Async Function Process(xlsBase64 As String) As Task(Of List(Of String))
        Dim esito As String = Await Task.Run(Function() As String
            ' Selects the grid columns for the ACL, leaving out special display types and
            ' deactivated attributes. The ORDER BY ordine fixes the position each column must have
            ' in the sheet, and both the header check and the row loop rely on that order.
            Dim dtExport As DataTable = MyUtil.getDataTable(System.Data.CommandType.Text, "SELECT COL.campodb, COL.campodbgroup, COL.display, COL.editable, COL.filtro, COL.formato, COL.id, COL.idACL, COL.ordinamento, COL.ordine, COL.testoheader, COL.tipovisua, COL.visible, COL.widthcol " &
                                                                " FROM TabGriglieColonne AS COL LEFT OUTER JOIN" &
                                                                " TabGriglieTipoVisua ON COL.tipovisua = TabGriglieTipoVisua.Codice" &
                                                                " WHERE (COL.idACL = " & _idacl.ToString() & ") AND (TabGriglieTipoVisua.Speciale = 0)" &
                                                                " AND (COL.campodb NOT IN (SELECT 'v' + TABELLA + '.' + CODICE AS Expr1" &
                                                                " FROM CRM_ATTRIBUTI WHERE (ATTIVATO = 0))) " &
                                                                "ORDER BY COL.ordine", "dtExport", "ImportAmbito.vb", "WCF", "")

            Dim dtCampiTabellaEstesa As DataTable = wsUtility.getAllFieldForSheetByModules(Modulo)

            Dim CampoDataGroup As String = ""
            Dim CampoDataset As String = ""
            Dim arrCampi As New List(Of String)
            Dim htDrp As New System.Collections.Specialized.ListDictionary
            ' The user's row. Later code reads USER_DOMINIO from its first row, so an unknown SID
            ' throws inside the sheet loop and ends the import with that message.
            Dim dtRowSchedeUtente As DataTable = wsLogin.getDatiUtenteBySID(UserSid)

            ' Builds arrCampi, the field names in sheet-column order, and htDrp, the subset shown
            ' as dropdowns. Exceptions here are not caught, so they surface from the awaited
            ' Process instead of as a returned message. A campodb listed twice as a dropdown makes
            ' ListDictionary.Add throw.
            For ii As Integer = 0 To dtExport.Rows.Count - 1
                ' Display type 19 marks a matrix column. Only the first one is kept, split at the
                ' dot into group and dataset, and later ones are skipped; the matrix column itself
                ' is not added to arrCampi.
                If dtExport.Rows(ii)("tipovisua") = 19 Then 'colonna matiriciale
                    If CampoDataset.Length = 0 Then
                        CampoDataGroup = dtExport.Rows(ii)("campodb").ToString().Split(".")(0)
                        CampoDataset = dtExport.Rows(ii)("campodb").ToString().Split(".")(1)
                    Else
                        Continue For
                    End If
                Else
                    ' The field name is wrapped in brackets for the column-info lookup. A
                    ' CONTROLLO of DROPDOWNLIST puts the field in htDrp so its cell values can be
                    ' translated later.
                    Dim dtTmp As DataTable = wsUtility.GetColumnInfoByFieldname("[" & dtExport.Rows(ii)("campodb").ToString() & "]")
                    If dtTmp IsNot Nothing AndAlso dtTmp.Rows.Count > 0 AndAlso dtTmp.Rows(0)("CONTROLLO") = "DROPDOWNLIST" Then
                        htDrp.Add(dtExport.Rows(ii)("campodb").ToString(), dtExport.Rows(ii)("campodb").ToString())
                    End If
                    arrCampi.Add(dtExport.Rows(ii)("campodb").ToString())

                    If dtTmp IsNot Nothing Then dtTmp.Dispose()
                End If
            Next
            ' Matrix sub-fields are appended after all ordinary fields, so their sheet columns
            ' must follow the plain ones. Any failure here is logged and returned as the result
            ' text.
            Try 'cerco se ci sono campi matriciali da esportare
                If (CampoDataset.Length > 0) Then
                    ' Finds the child attributes of the dataset's parent attribute, in ORDINEMAT
                    ' order. The parent is a TIPOLOGIA 2 row matched by table and code, or a
                    ' TIPOLOGIA 3 row matched by code, and quotes are doubled in the embedded
                    ' values.
                    Dim sqlMat As String = "SELECT        CRM_ATTRIBUTI.*, CRM_TIPODATI.VALORE, CRM_TIPODATI.DESCRIZIONE AS TIPODATIDESCRIZ, CRM_TIPODATI.REQLENGHT,  CRM_TIPODATI.REQDECIMALI, CRM_TIPODATI.REQDEFAULT, CRM_TIPODATI.REQCONTROLLO, CRM_TIPODATI.ORDINE, CRM_CLASSE_CAMPI.DescrizioneClasseAttributo " &
                              "FROM            CRM_ATTRIBUTI LEFT OUTER JOIN CRM_CLASSE_CAMPI ON CRM_ATTRIBUTI.CLASSE = CRM_CLASSE_CAMPI.CodiceTipoAttributo LEFT OUTER JOIN CRM_TIPODATI ON CRM_ATTRIBUTI.TIPO = CRM_TIPODATI.VALORE " &
                              "WHERE        (CRM_ATTRIBUTI.IDPADRE = (SELECT        ID FROM            CRM_ATTRIBUTI AS CRM_ATTRIBUTI_1 WHERE        ((TIPOLOGIA=2) AND (TABELLA = '" + Replace(CampoDataGroup, "'", "''") + "' OR 'vm' + TABELLA = '" + Replace(CampoDataGroup, "'", "''") + "') AND (CODICE = '" + Replace(CampoDataset, "'", "''") + "')) or  ((TIPOLOGIA=3) AND (CODICE = '" + Replace(CampoDataset, "'", "''") + "')) )) " &
                              "ORDER BY CRM_ATTRIBUTI.ORDINEMAT"
                    ' The query text is built before the "vm" prefix is stripped, so it still
                    ' carries the original group name that the 'vm' + TABELLA comparison can
                    ' match.
                    If (CampoDataGroup.StartsWith("vm")) Then
                        CampoDataGroup = CampoDataGroup.Substring(2)
                        ' With a "vm" group each CODICE is used as it is.
                        Dim dtMatr As DataTable = MyUtil.getDataTable(CommandType.Text, sqlMat, "dtMatr", "ImportAmbito.vb  matr 1", "", "")

                        For Each dtRow As DataRow In dtMatr.Rows
                            arrCampi.Add(dtRow("CODICE").ToString())

                            'lista dropdownlist
                            If (dtRow("CONTROLLO") = "DROPDOWNLIST") Then
                                htDrp.Add(dtRow("CODICE"), dtRow("CODICE"))
                            End If
                        Next
                    Else
                        ' Without the prefix, the first character of each CODICE is dropped, both
                        ' in arrCampi and as the dropdown key.
                        Dim dtMatr As DataTable = MyUtil.getDataTable(CommandType.Text, sqlMat, "dtMatr", "ImportAmbito.vb  matr 2", "", "")
                        For Each dtRow As DataRow In dtMatr.Rows
                            arrCampi.Add(dtRow("CODICE").ToString().Substring(1))

                            'lista dropdownlist
                            If (dtRow("CONTROLLO") = "DROPDOWNLIST") Then
                                htDrp.Add(dtRow("CODICE").ToString().Substring(1), dtRow("CODICE").ToString().Substring(1))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                MyUtil.ScriviLog(General.General.MessageType.Errore, "Recupero colonne matriciale da esportare", ex.Message, "Griglia.ascx.vb R.2542", "", "IdACL = " & _idacl, -1)
                Return ex.Message
            End Try

            ' Name of the ambito's key field. Together with TabellaEstesa it identifies a column
            ' that every row skips.
            Dim chiave As String = wcfUtil.GetChiaveAmbito(_usersid, _ambito, False)
            ' Extended main table of the module, used as the prefix for the domain and
            ' insertion-flag fields added to each row.
            Dim TabellaEstesa As String = MyUtil.QueryScalar(CommandType.Text, "SELECT TabPrincipaleEstesa FROM CRM_MODULI WHERE MODULO ='" + Replace(_modulo, "'", "''") + "'",
                                                             "ImportData.vb r147", "", -1)

            Dim retCode As String = ""
            Dim fData As Byte()
            Dim fPath As String
            ' The upload is decoded and written to the GUI log folder so ExcelPackage can open it
            ' from disk. Invalid Base64 throws here, outside the Try blocks.
            fData = Convert.FromBase64String(xlsBase64)

            ' Characters not allowed in file names split the ambito, and the pieces are rejoined
            ' with "_". For example, "A/B" becomes "A_B" on Windows, and Nothing becomes "".
            Dim nomeAmbito As String = String.Join("_", If(Ambito, "").Split(Path.GetInvalidFileNameChars()))
            ' The tick count keeps each import's file name distinct.
            fPath = GridSettings.GUILogPath.TrimEnd("\") & "\Import_" & nomeAmbito & "_" & DateTime.Now.Ticks.ToString() & ".xlsx"
            File.WriteAllBytes(fPath, fData)

            Using pck As New ExcelPackage(New FileInfo(fPath))
                ' crow records how far the current row got and is written to the log when the Try
                ' fails. chkCRMDom and chkDranoBex live for the whole sheet, so once one row sets
                ' them they stay set for later rows.
                Dim crow As Integer = 1
                Dim chkCRMDom As Boolean = False
                Dim chkDranoBex As Boolean = False

                Try
                    ' The tab is chosen by name. A missing tab yields Nothing, and the following
                    ' Dimension access throws into the Catch below.
                    Dim oSheet As ExcelWorksheet = pck.Workbook.Worksheets(_NomeTab)

                    'a partire dalla riga 2 carico i valori presenti in ogni cella
                    Dim dictColReport As New SortedDictionary(Of Integer, String)
                    ' Headers come from row 2, keyed by zero-based column index; for example, key
                    ' 0 comes from A2 and key 3 from D2.
                    For idxColXls As Integer = 0 To oSheet.Dimension.End.Column - 1
                        dictColReport.Add(idxColXls, CType(oSheet.Cells(GetExcelColumn(idxColXls) & "2"), ExcelRange).Text.Trim())
                    Next

                    'ultima colonna deve corrispondere alla chiave
                    If (dictColReport.Last.Value <> "CRM_CHIAVETAB") Then
                        ' The last header must read CRM_CHIAVETAB, otherwise this message is what
                        ' Process returns. The header is then removed so that only field headers
                        ' remain.
                        Throw New Exception("ErrExcel: La tebella non contiene il campo chiave obbligatorio CRM_CHIAVETAB")
                    End If

                    'rimuove la chiave (che non deve essere associata ad un campo)
                    dictColReport.Remove(dictColReport.Last.Key)

                    ' Each remaining header is compared, trimmed and case-insensitively, with
                    ' testoheader of the dtExport row at the same index, then removed. The loop
                    ' bound is fixed at the start, so it covers every header. A header beyond the
                    ' last dtExport row throws and counts as a mismatch.
                    Dim isTableOK As Boolean = True
                    For idxColXls As Integer = 0 To dictColReport.Count - 1
                        Try
                            'verifico che il nome della colonna sia lo stesso della tabella sorgente

                            If (dtExport.Rows(idxColXls).Field(Of String)("testoheader").ToLower().Trim() <> dictColReport(idxColXls).ToLower().Trim()) Then isTableOK = False
                            dictColReport.Remove(idxColXls)
                        Catch ex As Exception
                            isTableOK = False
                        End Try
                    Next

                    'ci sono restate colonne e il numero di colonne sono differenti
                    If (dictColReport.Count > 0) Then
                        ' Keys still present come only from comparisons that threw, so a mismatch
                        ' in count is caught here.
                        isTableOK = False
                    End If

                    If (isTableOK = False) Then
                        Return "ErrExcel: Le intestazioni della tabella non sono compatibili con i campi per l&rsquo;importazione"
                    End If

                    crow = 2
                    ' With a last row of 12 this gives 10. idx then runs from 2 to 11, reading
                    ' sheet rows idx + 1, which are rows 3 to 12.
                    _tot = oSheet.Dimension.End.Row - 2
                    For idx As Integer = 2 To oSheet.Dimension.End.Row - 1
                        'valorizzo la relazione per la linea in questione
                        crow = 3

                        ' arrData collects {field, value} pairs for one record. Cells are read by
                        ' the field's position in arrCampi, so column A holds arrCampi(0).
                        Dim arrData As New List(Of String())
                        Dim tmpCRMCHIAVETAB As String = ""

                        'Se esiste la colonna CHIAVETAB, questa viene valorizzata da un utente abilitato e per ogni riga
                        'poichè può essere corrispondente ad una scheda che non appartiene all'utente corrente.
                        'Se invece non esiste la colonna CHIAVETAB, ogni importazione corrisponderà ad una scheda dell'utente

                        'ciclo per ogni colonna xls   (l'ultima è la chiave che non viene considerata. Se valorizzata indica
                        'la chiavetab dell'optional da modificare)
                        For idxColXls As Integer = 0 To arrCampi.Count - 1
                            crow = 4

                            'la valorizzazione del dominio e dell'utente viene effettuata automaticamente
                            'sia per inserimento che per modifica
                            If (arrCampi(idxColXls).ToUpper() = (TabellaEstesa & "." & chiave).ToUpper() OrElse
                            arrCampi(idxColXls).ToUpper().EndsWith(".CRM_DOMINIO") OrElse
                            arrCampi(idxColXls).ToUpper().EndsWith("._DRANOBEX_INS")) Then
                                ' The key field, the domain field and the insertion-flag field are
                                ' never taken from the sheet; domain and flag are added further
                                ' down.
                                Continue For
                            End If

                            crow = 5
                            If (htDrp.Contains(arrCampi(idxColXls).ToString())) Then 'valore campo drop da estrarre
                                crow = 6
                                Dim lkpText As String
                                ' In TXT mode the cell holds the description, and the code is
                                ' found by matching it against the dropdown's pairs; the first
                                ' match wins. If nothing matches, lkpText gets the key of the
                                ' default pair, Nothing for string keys, which VB treats as "", so
                                ' the field is left out. VAL mode and any other mode take the cell
                                ' text unchanged.
                                If (_drpMode.ToUpper.Equals("TXT")) Then
                                    'estraggo TabPopupDropLookUp.Codice from TabPopupDropLooKUp.Descrizione desunta dalla tabella xls
                                    'quindi se la datasource è tabella è necessario che la descrizione non abbia ripetuzioni
                                    Dim txtDecod As String = CType(oSheet.Cells(GetExcelColumn(idxColXls) & (idx + 1).ToString()), ExcelRange).Text
                                    lkpText = wcfUtil.GetDataDrpSimple(UserSid, dtRowSchedeUtente(0)("USER_DOMINIO"), Ambito, arrCampi(idxColXls).ToString(), "").FirstOrDefault(Function(kv) kv.Value = txtDecod).Key
                                ElseIf (_drpMode.ToUpper.Equals("VAL")) Then
                                    'valore xls è tabPopupDropLookup.Codice
                                    lkpText = CType(oSheet.Cells(GetExcelColumn(idxColXls) & (idx + 1).ToString()), ExcelRange).Text
                                Else
                                    'valore xls è tabPopupDropLookup.testoapplicativo
                                    lkpText = CType(oSheet.Cells(GetExcelColumn(idxColXls) & (idx + 1).ToString()), ExcelRange).Text
                                End If

                                crow = 7
                                ' Empty values add nothing, so those fields are not sent. Pipes
                                ' become slashes because "|" is the separator later used in
                                ' strValue.
                                If (lkpText <> "") Then arrData.Add(New String() {arrCampi(idxColXls).ToString(), lkpText.Replace("|", "/")})

                                crow = 8

                            Else 'valore campo standard da salvare
                                Dim strVal As String = CType(oSheet.Cells(GetExcelColumn(idxColXls) & (idx + 1).ToString()), ExcelRange).Text
                                If (strVal <> "") Then arrData.Add(New String() {arrCampi(idxColXls).ToString(), _
                                                                                 CType(oSheet.Cells(GetExcelColumn(idxColXls) & (idx + 1).ToString()), ExcelRange).Text.Replace("|", "/")})
                                crow = 9
                            End If

                            crow = 10
                            ' These flags note that the sheet itself mapped a field containing the
                            ' domain or insertion-flag name, which suppresses the automatic pairs
                            ' below.
                            If (arrCampi(idxColXls).ToString().ToUpper().Contains("CRM_DOMINIO")) Then chkCRMDom = True
                            If (arrCampi(idxColXls).ToString().ToUpper().Contains("_DRANOBEX_INS")) Then chkDranoBex = True
                        Next

                        crow = 11
                        ' A sheet wider than the configured column list carries the record key in
                        ' the first extra column. For example, with 5 dtExport rows and 6 sheet
                        ' columns the key is read from column F; a blank cell gives "".
                        If (dtExport.Rows.Count < oSheet.Dimension.End.Column) Then 'sono state inserite colonne di calcolo sull'excel
                            tmpCRMCHIAVETAB = CType(oSheet.Cells(GetExcelColumn(dtExport.Rows.Count) & (idx + 1).ToString()), ExcelRange).Text
                        End If

                        crow = 12
                        'verifica della multiutenza per aggiungere dominio e utente
                        Dim isMisto As Object = IIf(MyUtil.QueryScalar(CommandType.Text, "SELECT Misto FROM CRM_AMBITI WHERE CODICEAMBITO = '" & Replace(Ambito, "'", "''") & "'", "GestioneColonneGriglia.aspx.vb r39", "", "") = 1, True, False)
                        ' Misto is queried once per data row; a value of 1 means a mixed ambito.
                        ' In that case each child module gets its domain and insertion-flag
                        ' fields, prefixed by the child ambito. Otherwise both branches below add
                        ' the same pairs: the user's domain and flag 1 on the extended table.
                        If (CType(isMisto, Boolean) = True) Then
                            'aggiunta dei campi dominio e utente prendendoli dai moduli ambito_figlio
                            Dim dtModuli As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT menugriglia as AMBITO, tplScheda AS MODULO" &
                                                                                            " FROM CRM_AMBITI_MISTI" &
                                                                                            " INNER JOIN TabGriglie ON CRM_AMBITI_MISTI.AMBITO_FIGLIO = TabGriglie.menugriglia" &
                                                                                            " WHERE AMBITO_MISTO = '" & Replace(Ambito, "'", "''") & "'",
                                                                                     "dtModuli", "GestioneColonneGriglia.vb r335", "", "")

                            Dim dvFields As DataTable
                            Dim dictFieldModule As New Dictionary(Of String, DataTable) 'key = modulo
                            ' The fields are found by CODICE in each child module, stripped of
                            ' brackets and given the value "1". They are added only while the
                            ' sheet has not supplied them.
                            For nn As Integer = 0 To dtModuli.Rows.Count - 1
                                dvFields = wsUtility.getAllFieldForSheetByModules(dtModuli.Rows(nn)("MODULO"))
                                If (chkCRMDom = False) Then
                                    Dim rDom As DataRow = dvFields.AsEnumerable().FirstOrDefault(Function(f) f("CODICE").ToUpper() = "CRM_DOMINIO")
                                    If (rDom IsNot Nothing) Then
                                        arrData.Add(New String() {dtModuli.Rows(nn)("AMBITO") + "." + rDom("fieldname").replace("[", "").Replace("]", ""), "1"})
                                    End If
                                End If
                                If (chkDranoBex = False) Then
                                    Dim rDom As DataRow = dvFields.AsEnumerable().FirstOrDefault(Function(f) f("CODICE").ToUpper() = "_DRANOBEX_INS")
                                    If (rDom IsNot Nothing) Then
                                        arrData.Add(New String() {dtModuli.Rows(nn)("AMBITO") + "." + rDom("fieldname").replace("[", "").Replace("]", ""), "1"})
                                    End If
                                End If
                            Next
                        Else
                            'aggiunta dei campi dominio e utente prendendoli di default
                            If (tmpCRMCHIAVETAB = "") Then
                                'inserisco dominio e flag di inserimento se non presenti in tabella xls
                                If (chkCRMDom = False) Then arrData.Add(New String() {TabellaEstesa & ".CRM_DOMINIO", dtRowSchedeUtente(0)("USER_DOMINIO").ToString()})
                                If (chkDranoBex = False) Then arrData.Add(New String() {TabellaEstesa + "._DRANOBEX_INS", "1"})
                            Else
                                'verifico che il campodominio sia presente nella tabella xls
                                If (chkCRMDom = False) Then arrData.Add(New String() {TabellaEstesa & ".CRM_DOMINIO", dtRowSchedeUtente(0)("USER_DOMINIO").ToString()})
                                If (chkDranoBex = False) Then arrData.Add(New String() {TabellaEstesa + "._DRANOBEX_INS", "1"})
                            End If
                        End If

                        crow = 13
                        ' Flattens all pairs as "field|value|field|value".
                        Dim strValue = String.Join("|", arrData.Select(Function(row) row(0) & "|" & row(1)))

                        Dim sID As String
                        ' One record is saved per sheet row, and tmpCRMCHIAVETAB names the
                        ' existing record when set. Each save finishes before the next row is
                        ' read, so rows saved before a failure stay saved.
                        sID = wsSchede.saveDataField(Ambito, Modulo, tmpCRMCHIAVETAB, arrData.ToArray(), UserSid, "", True)

                        _counter += 1

                    Next
                    crow = 14
                    oSheet = Nothing

                Catch ex As Exception
                    ' The log entry carries crow, showing which step of the current row failed;
                    ' Counter shows how many rows were saved before it.
                    MyUtil.ScriviLog(General.General.MessageType.Errore, "btnSubmit Clik", "Import dei dati - strLog:" & crow.ToString() & " - " & ex.Message, "ImportData.aspx", "", "Result function SaveData_1.3: TabEstesa:" & TabellaEstesa, "")

                    Return ex.Message
                End Try
            End Using

            ' Reaching here means the header check passed and every data row went through
            ' saveDataField.
            Return ""
        End Function)

        ' The caller gets a one-element list holding that text.
        Dim result As New List(Of String)
        result.Add(esito)
        Return result
    End Function
End Class
