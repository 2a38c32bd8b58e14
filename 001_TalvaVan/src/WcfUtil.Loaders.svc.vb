' Loader classes nested in WcfUtil read grid configuration from the database and turn each row
' into a Drake object: display formats, display types, metadata-derived grid columns and an ACL's
' required columns. Each loader builds its SQL by concatenating text, doubling single quotes in
' every inserted value. Each loader locks on owner.MyUtil around every query, so calls from
' different loaders on the same owner run one at a time. DBNull values become empty strings. The
' copy constructors copy the settings but not owner or Parent, so that field must be assigned
' before any loading method runs, because each one dereferences owner.MyUtil.
Partial Public Class WcfUtil

    Partial Friend NotInheritable Class FormatoVisuaLoader
        Public aliasDb As String
        Public owner As WcfUtil

        ''' <summary>
        ''' Returns the display formats ordered by Ordine, restricted to the IdVisua codes taken
        ''' from tipiVisua when tipiVisua has entries. A missing or empty result gives an empty list, never
        ''' Nothing.
        ''' </summary>
        Friend Function CaricaFormatiVisua() As List(Of DrakeFormatoVisua)
            ' When tipiVisua is Nothing, the null-conditional Select yields Nothing.
            ' FormatiVisuaSql then adds no WHERE clause, so every format is loaded.
            Dim sql As String = FormatiVisuaSql(tipiVisua?.Select(Function(t) t.Codice).ToList())
            Dim listaFormati As List(Of DrakeFormatoVisua)
            Dim dt As DataTable

            listaFormati = New List(Of DrakeFormatoVisua)

            ' Every loader locks this same MyUtil instance, so queries on one owner never overlap.
            SyncLock owner.MyUtil
                dt = owner.MyUtil.getDataTable(CommandType.Text, sql, "FormatoVisua", "WcfUtil.svc.vb r345", "", aliasDb)
            End SyncLock

            ' A Nothing table and a table with no rows both leave listaFormati empty.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                For Each dr As Object In dt.Rows
                    Dim newItem As New DrakeFormatoVisua

                    ' Each column falls back to "" on DBNull, so Ordine can be "" rather than a
                    ' number.
                    newItem.Valore = If(Not IsDBNull(dr("Valore")), dr("Valore"), "")
                    newItem.Testo = If(Not IsDBNull(dr("Testo")), dr("Testo"), "")
                    newItem.IdVisua = If(Not IsDBNull(dr("IdVisua")), dr("IdVisua"), "")
                    newItem.Ordine = If(Not IsDBNull(dr("Ordine")), dr("Ordine"), "")

                    listaFormati.Add(newItem)
                Next

            End If

            Return listaFormati
        End Function

        ''' <summary>
        ''' The query of CaricaFormatiVisua: the display formats of the given IdVisua codes, ordered
        ''' by Ordine. WcfUXManager.CDP_ACL runs it too.
        ''' </summary>
        Friend Shared Function FormatiVisuaSql(codici As List(Of String)) As String
            Dim sql As String = "SELECT * FROM TabGriglieFormatoVisua "

            ' A null or empty list adds no WHERE clause, so every format is returned. Codes A
            ' and B give "WHERE IdVisua = 'A' OR IdVisua = 'B' ORDER BY Ordine", with the last
            ' code added without a trailing OR.
            If codici IsNot Nothing AndAlso codici.Count > 0 Then
                sql += "WHERE "
                ' With a single code this loop runs zero times, and only the final line adds the
                ' condition.
                For i As Integer = 0 To codici.Count - 2
                    ' Doubling quotes keeps the code inside the literal: a code O'X becomes
                    ' 'O''X'.
                    sql = sql + "IdVisua = '" + Replace(codici(i), "'", "''") + "' OR "
                Next
                sql = sql + "IdVisua = '" + Replace(codici.Last(), "'", "''") + "'"
            End If
            sql += " ORDER BY Ordine"
            Return sql
        End Function
    End Class

    ''' <summary>
    ''' Loads only the display types marked selectable, ordered by description, into DrakeTipoVisua
    ''' objects.
    ''' </summary>
    Friend NotInheritable Class TipoVisuaLoader
        Public aliasDb As String
        Public owner As WcfUtil

        ''' <summary>
        ''' Only aliasDb is copied, so owner has to be set on the new instance before
        ''' CaricaTipiVisua runs.
        ''' </summary>
        Public Sub New(ByVal other As TipoVisuaLoader)
            If other IsNot Nothing Then
                aliasDb = other.aliasDb
            End If
        End Sub

        Friend Function CaricaTipiVisua() As List(Of DrakeTipoVisua)

            Dim sql As String = "select * from TabGriglieTipoVisua where Selezionabile=1 order by descrizione"
            Dim dt As DataTable
            Dim lstTipoVisua As New List(Of DrakeTipoVisua)

            SyncLock owner.MyUtil
                dt = owner.MyUtil.getDataTable(CommandType.Text, sql, "TipoVisua", "WcfUtil.svc.vb r345", "", aliasDb)
            End SyncLock

            ' Nothing or no rows returns the empty list created above.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                For Each dr As Object In dt.Rows
                    Dim newItem As New DrakeTipoVisua

                    newItem.Codice = If(Not IsDBNull(dr("Codice")), dr("Codice"), "")
                    newItem.Descrizione = If(Not IsDBNull(dr("Descrizione")), dr("Descrizione"), "")
                    ' Selezionabile and Speciale get "" when the database value is NULL.
                    newItem.Selezionabile = If(Not IsDBNull(dr("Selezionabile")), dr("Selezionabile"), "")
                    newItem.Speciale = If(Not IsDBNull(dr("Speciale")), dr("Speciale"), "")
                    newItem.CastAs = If(Not IsDBNull(dr("CastAs")), dr("CastAs"), "")

                    lstTipoVisua.Add(newItem)
                Next

            End If

            Return lstTipoVisua
        End Function
    End Class

    ''' <summary>
    ''' Builds default grid columns for an ambito from field metadata of its module, or of every
    ''' child module when the ambito is mixed.
    ''' </summary>
    Friend NotInheritable Class ColonneMetatableLoader
        Public ambito As String
        Public aliasDb As String
        Public viewModule As String
        Public idACL As String
        Public owner As WcfUtil

        ''' <summary>
        ''' Copies the four settings but not owner. CaricaColonne locks on owner.MyUtil, so owner
        ''' must be assigned first.
        ''' </summary>
        Public Sub New(ByVal other As ColonneMetatableLoader)
            If other IsNot Nothing Then
                ambito = other.ambito
                aliasDb = other.aliasDb
                viewModule = other.viewModule
                idACL = other.idACL
            End If
        End Sub

        ''' <summary>
        ''' The path depends on CRM_AMBITI.Misto. A plain ambito reads viewModule's fields with one
        ''' procedure call. A mixed one reads each child's module and prefixes its field names with
        ''' the child ambito. Every resulting row then becomes a DrakeGridColumn with fixed
        ''' defaults.
        ''' </summary>
        Private Function CaricaColonne() As List(Of DrakeGridColumn)

            Dim colonneGriglia As New List(Of DrakeGridColumn)
            Dim speciale As String = String.Empty
            Dim dt As New DataTable
            Dim dsModuli As New DataTable
            Dim isMisto As Boolean
            Dim dtTemp As DataTable

            SyncLock owner.MyUtil
                ' Misto is compared with 1, so only the value 1 makes the ambito mixed.
                isMisto = CBool(IIf(owner.MyUtil.QueryScalar(CommandType.Text, "SELECT Misto FROM CRM_AMBITI WHERE CODICEAMBITO = '" + Replace(ambito, "'", "''") + "'", "GestioneColonneGriglia.aspx.vb r39", aliasDb, "") = 1, True, False))
            End SyncLock

            If Not isMisto Then
                SyncLock owner.MyUtil
                    ' The module is passed wrapped in '%|' and '|%', with its quotes doubled.
                    dt = owner.MyUtil.getDataTable(CommandType.Text, "EXEC dbo.dsutility_GetAllAliasFieldAndInfoByModule @Modulo = '%|" + Replace(viewModule, "'", "''") + "|%'", "dt", "WcfUtil.svc.vb r345", "", "")
                End SyncLock
            Else
                SyncLock owner.MyUtil
                    ' Each row pairs a child ambito (menugriglia) with its module (tplScheda)
                    ' through the join on AMBITO_FIGLIO.
                    dsModuli = owner.MyUtil.getDataTable(CommandType.Text, "SELECT menugriglia as AMBITO, tplScheda AS MODULO FROM CRM_AMBITI_MISTI INNER JOIN TabGriglie ON CRM_AMBITI_MISTI.AMBITO_FIGLIO = TabGriglie.menugriglia WHERE AMBITO_MISTO = '" + Replace(ambito, "'", "''") + "'", "dtModuli", "GestioneColonneGriglia.vb r335", "", aliasDb)
                End SyncLock
                SyncLock owner.MyUtil
                    ' If no child rows come back, dt stays the empty table made at the start, and
                    ' the method returns an empty list.
                    For i As Integer = 0 To dsModuli.Rows.Count - 1

                        If (i = 0) Then
                            dt = owner.MyUtil.getDataTable(CommandType.Text, "EXEC dbo.dsutility_GetAllAliasFieldAndInfoByModule @Modulo = '%|" + Replace(dsModuli.Rows(i)("MODULO").ToString(), "'", "''") + "|%'", "dt", "WcfUtil.svc.vb r345", "", "")
                            ' The column is made writable so the loop below can rewrite fieldName
                            ' in place.
                            dt.Columns("fieldName").ReadOnly = False
                            For Each row As Object In dt.Rows
                                ' Every "[" gets the child ambito inserted after it: "[Campo]"
                                ' with AMBITO "X" becomes "[X.Campo]". This dot later marks the
                                ' field as non-special.
                                row("fieldName") = row("fieldName").ToString().Replace("[", CStr("[" + dsModuli.Rows(i)("AMBITO") + "."))
                            Next
                        Else
                            ' Later children go into dtTemp, get the same prefixing, and are
                            ' merged into the first table.
                            dtTemp = owner.MyUtil.getDataTable(CommandType.Text, "EXEC dbo.dsutility_GetAllAliasFieldAndInfoByModule @Modulo = '%|" + Replace(dsModuli.Rows(i)("MODULO").ToString(), "'", "''") + "|%'", "dt", "WcfUtil.svc.vb r345", "", "")
                            dtTemp.Columns("fieldName").ReadOnly = False
                            For Each row As Object In dtTemp.Rows
                                row("fieldName") = row("fieldName").ToString().Replace("[", CStr("[" + dsModuli.Rows(i)("AMBITO") + "."))
                            Next
                            ' Merge adds dtTemp's rows to dt, so dt ends up holding fields from
                            ' all child modules.
                            dt.Merge(dtTemp)
                        End If
                    Next
                End SyncLock
            End If

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                For Each dr As Object In dt.Rows

                    Dim widthcol As String
                    Dim tipovisua As String = String.Empty

                    ' A field name without "." is treated as special ("1"), and its display type
                    ' comes from TIPOLOGIA. A dotted name is "0", and its display type is looked
                    ' up in CRM_TIPODATI by TIPO.
                    If Not dr.Item("fieldName").ToString.Contains(".") Then

                        ' speciale is a String, so the assignment stores "1".
                        speciale = 1
                        tipovisua = If(Not IsDBNull(dr("TIPOLOGIA")), dr("TIPOLOGIA"), "")

                    Else

                        speciale = 0

                        'sulla tabella CRM_TIPODATI
                        Dim sqlTipoDati As String = "Select * From CRM_TIPODATI Where VALORE = '" + Replace(dr.Item("TIPO").ToString(), "'", "''") + "'"
                        Dim dtTipoDati As DataTable
                        SyncLock owner.MyUtil
                            dtTipoDati = owner.MyUtil.getDataTable(CommandType.Text, sqlTipoDati, "TipoDati", "WcfUtil.svc.vb r345", "", "")
                        End SyncLock

                        ' When no CRM_TIPODATI row matches, tipovisua stays empty.
                        If dtTipoDati.Rows.Count > 0 Then
                            tipovisua = dtTipoDati.Rows(0)("VALOREGRID")
                            dtTipoDati.Dispose()
                        End If

                    End If

                    widthcol = String.Empty
                    ' A NULL or zero width falls back to "100". WIDTH 0 gives "100", while WIDTH
                    ' 150 gives "150".
                    If (IsDBNull(dr.Item("WIDTH")) OrElse dr.Item("WIDTH") = 0) Then
                        widthcol = "100"
                    Else
                        widthcol = dr.Item("WIDTH")
                    End If

                    Dim colNew As New DrakeGridColumn
                    colNew.testoheader = If(Not IsDBNull(dr("Etichetta")), dr("Etichetta"), "")
                    ' campodb drops the brackets, while fieldName keeps them: "[X.Campo]" gives
                    ' campodb "X.Campo".
                    colNew.campodb = If(Not IsDBNull(dr("fieldName")), dr("fieldName").ToString().Replace("[", "").Replace("]", ""), "")
                    colNew.fieldName = If(Not IsDBNull(dr("fieldName")), dr("fieldName"), "")
                    colNew.classe = If(Not IsDBNull(dr("DescrizioneClasseAttributo")), dr("DescrizioneClasseAttributo"), "")
                    colNew.tipologia = If(Not IsDBNull(dr("TIPOLOGIA")), dr("TIPOLOGIA"), "")
                    colNew.speciale = speciale
                    colNew.tipovisua = tipovisua
                    colNew.widthcol = widthcol
                    colNew.tooltip = If(Not IsDBNull(dr("Etichetta")), dr("Etichetta"), "")
                    ' Metadata columns start visible, displayed and sortable, not editable or
                    ' filterable, with no format.
                    colNew.visible = 1
                    colNew.display = 1
                    colNew.editable = 0
                    colNew.ordinamento = 1
                    colNew.filtro = 0
                    colNew.formato = String.Empty

                    ' idACL must be set, since ToString is called on it for every column.
                    colNew.idACL = idACL.ToString()
                    colNew.id = If(Not IsDBNull(dr("ID")), dr("ID"), "")

                    colonneGriglia.Add(colNew)

                Next
                dt.Dispose()

            End If

            Return colonneGriglia

        End Function
    End Class

    ''' <summary>
    ''' Loads the columns of one grid ACL whose campodb is listed in the grid's COLREQUIRED text.
    ''' </summary>
    Friend NotInheritable Class ColonneObbligatorieLoader
        Public griglia As String
        Public aclColonna As String
        Public aliasDb As String
        Public owner As WcfUtil

        ''' <summary>
        ''' Copies the three settings but not owner, which CaricaColonneObbligatorie needs for its
        ''' locks.
        ''' </summary>
        Public Sub New(ByVal other As ColonneObbligatorieLoader)
            If other IsNot Nothing Then
                griglia = other.griglia
                aclColonna = other.aclColonna
                aliasDb = other.aliasDb
            End If
        End Sub

        Private Function CaricaColonneObbligatorie() As List(Of DrakeGridColumn)

            Dim columnList As New List(Of DrakeGridColumn)
            Dim dtGrigliaAclColonne As DataTable
            ' COLREQUIRED is split on commas by Func_3iSplit. Because the WHERE tests ACL.id and
            ' COL.campodb, only rows where both left joins matched are returned.
            Dim sql As String = "select COL.* from TabGriglie GRI left join TabGriglieACL ACL on GRI.id=ACL.idGriglia left join TabGriglieColonne COL on ACL.id=COL.idACL where GRI.ID = '" + Replace(griglia, "'", "''") + "' And ACL.id = '" + Replace(aclColonna, "'", "''") + "' And COL.campodb in (select * from Func_3iSplit(GRI.COLREQUIRED,','))"

            SyncLock owner.MyUtil
                dtGrigliaAclColonne = owner.MyUtil.getDataTable(CommandType.Text, sql, "DettaglioCampiObbligatori", "WcfUtil.svc.vb r345", "", aliasDb)
            End SyncLock
            ' A Nothing result returns the empty list. An empty table also ends with an empty
            ' list, because the loop never runs.
            If dtGrigliaAclColonne Is Nothing Then Return columnList

            ' These holders are reset at the top of every row, so values from one column never
            ' leak into the next.
            Dim classeCampoObb As String = String.Empty
            Dim resourceCampoObb As String = String.Empty
            Dim tipologia As String = String.Empty
            Dim isSpeciale As String = String.Empty
            Dim dtInfoColObb As New DataTable

            For Each row As DataRow In dtGrigliaAclColonne.Rows

                classeCampoObb = String.Empty
                resourceCampoObb = String.Empty
                tipologia = String.Empty
                isSpeciale = String.Empty

                ' "T.Campo" splits into alias "T" and code "Campo". Only the first two parts are
                ' used, so for "A.B.C" the code is "B".
                If row("campodb").ToString.Contains(".") Then
                    Dim tableAlias As String = row("campodb").ToString.Split("."c)(0)
                    Dim fieldName As String = row("campodb").ToString.Split("."c)(1)

                    sql = "EXEC dbo.dsutility_getFieldInfoFromCodiceCampo @tableAlias = '" + tableAlias.ToString.Replace("'", "''") + "', @tabella = '', @CodiceCampo = '" + fieldName.ToString.Replace("'", "''") + "'"
                    SyncLock owner.MyUtil
                        dtInfoColObb = owner.MyUtil.getDataTable(CommandType.Text, sql, "dtInfoColObb", "WcfUtil.svc.vb r345", "", "")
                    End SyncLock
                    ' With no info row, class, tooltip and tipologia stay empty.
                    If dtInfoColObb IsNot Nothing AndAlso dtInfoColObb.Rows.Count > 0 Then
                        classeCampoObb = dtInfoColObb.Rows(0)("DescrizioneClasseAttributo").ToString
                        resourceCampoObb = dtInfoColObb.Rows(0)("Etichetta").ToString
                        tipologia = dtInfoColObb.Rows(0)("TIPOLOGIA").ToString
                    End If
                Else

                    ' Undotted columns are labelled "Colonna Speciale", speciale becomes "1", and
                    ' tipologia is taken from the row's TipoVisua.
                    classeCampoObb = "Colonna Speciale"
                    isSpeciale = 1
                    tipologia = row("TipoVisua")
                End If

                Dim gridCol As New DrakeGridColumn

                gridCol.campodb = If(Not IsDBNull(row("campodb")), row("campodb"), "")
                gridCol.testoheader = If(Not IsDBNull(row("testoheader")), row("testoheader"), "")
                gridCol.classe = classeCampoObb
                gridCol.tipologia = tipologia
                gridCol.tipovisua = If(Not IsDBNull(row("tipovisua")), row("tipovisua"), "")
                gridCol.widthcol = If(Not IsDBNull(row("widthcol")), row("widthcol"), "")
                gridCol.visible = If(Not IsDBNull(row("visible")), row("visible"), "")
                gridCol.display = If(Not IsDBNull(row("display")), row("display"), "")
                gridCol.editable = If(Not IsDBNull(row("editable")), row("editable"), "")
                gridCol.ordinamento = If(Not IsDBNull(row("ordinamento")), row("ordinamento"), "")
                gridCol.filtro = If(Not IsDBNull(row("filtro")), row("filtro"), "")
                gridCol.speciale = isSpeciale
                gridCol.formato = If(Not IsDBNull(row("formato")), row("formato"), "")
                ' Every column this method returns has enabled set to False.
                gridCol.enabled = False
                gridCol.id = If(Not IsDBNull(row("id")), row("id"), "")
                gridCol.fieldName = If(Not IsDBNull(row("fieldName")), row("fieldName"), "")
                gridCol.tooltip = resourceCampoObb
                gridCol.idACL = If(Not IsDBNull(row("idACL")), row("idACL"), "")

                columnList.Add(gridCol)

            Next
            dtGrigliaAclColonne.Dispose()
            ' Disposes the info table from the last dotted row. If there was none, it disposes the
            ' empty table made before the loop.
            dtInfoColObb.Dispose()

            Return columnList

        End Function
    End Class

    Partial Friend NotInheritable Class ScritturaColonne
        Public SqlText As String
        Public IdACL As String
        Public Parent As WcfUtil

        ''' <summary>
        ''' Copies SqlText, IdACL and Colonne but not Parent.
        ''' </summary>
        Public Sub New(ByVal other As ScritturaColonne)
            If other IsNot Nothing Then
                SqlText = other.SqlText
                IdACL = other.IdACL
                Colonne = other.Colonne
            End If
        End Sub
    End Class

End Class
