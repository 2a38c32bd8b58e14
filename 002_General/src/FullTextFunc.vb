''' <summary>
''' Runs SQL Server full-text searches for a CRM module and merges their results.
''' GetTabelleDelModulo lists the full-text tables assigned to a module group, GetResultFullText
''' searches one such table with CONTAINSTABLE or FREETEXTTABLE, and GetDTlinq unions two result
''' tables. Queries go through the General helper, with connection settings from ParamGriglie
''' applied on every call. The session ID is held in a field: it is passed in the constructor or
''' read from the HTTP session on the first GetTabelleDelModulo call, and GetResultFullText reuses
''' whatever value the field holds at that point.
''' </summary>
Public Class FullTextFunc
    Dim wsUtility As New wsUtility.InternalUtility
    Public Myutil As New General
    Dim GridSettings As New ParamGriglie
    Dim VarHttpContext As System.Web.HttpContext
    Dim SessionID As String = ""
    ''' <summary>
    ''' Either a non-null HttpContext or a session ID is expected; when the context is Nothing,
    ''' GetTabelleDelModulo needs a non-empty IDSessione, or its session lookup has no context to
    ''' read.
    ''' </summary>
    Public Sub New(ByRef ProjectSession As Object, Optional IDSessione As String = "")
        If Not ProjectSession Is Nothing Then
            VarHttpContext = CType(ProjectSession, System.Web.HttpContext)
        Else
            SessionID = IDSessione
        End If
    End Sub
    
    ''' <summary>
    ''' GetTabelleDelModulo VisuaSkd
    ''' </summary>
    Public Function GetTabelleDelModulo(VisuaSkd As String) As DataTable
        Dim strSQL As String, NomeTabella As String
        Myutil.ConnectionString = GridSettings.DataConn
        Myutil.DataBase = GridSettings.dbTypeData
        Dim DTScreen As New DataTable
        If SessionID = "" Then
            SessionID = CType(VarHttpContext.Session, System.Web.SessionState.HttpSessionState).SessionID
        End If
        ' Pipes are wrapped around GruppiModulo so that only whole group names match: "A|B"
        ' becomes "|A|B|", which matches "%|B|%" but not a group called "BB".
        strSQL = " SELECT DISTINCT NomeTabella FROM CRM_DEF_TABELLE_MODULI where '|'+GruppiModulo+'|' like '%|" & Replace(VisuaSkd, "'", "''") & "|%' AND isFullText = 1"
        NomeTabella = "Tabelle_" & VisuaSkd
        DTScreen = Myutil.getDataTable(CommandType.Text, strSQL, NomeTabella, "FullTextFunc.vb R.33", SessionID, "")
        Return DTScreen
    End Function

    ''' <summary>
    ''' GetResultFullText Tabella TxtSearch TabIsEstesa
    ''' </summary>
    Public Function GetResultFullText(Tabella As String, TxtSearch As String, TabIsEstesa As String) As DataTable
        Dim strSQL As String = "", NomeTab As String
        Myutil.ConnectionString = GridSettings.DataConn
        Myutil.DataBase = GridSettings.dbTypeData
        ' The URL has to be set before the two web-service calls below, which supply the returned
        ' column expression and the key column joined to t.[Key].
        wsUtility.Url = GridSettings.UrlwsUtility
        Dim DTScreen As New DataTable
        Dim Ritorno As String = wsUtility.GetReturnFullText(Tabella), CampoChiave As String = wsUtility.getKeyFullText(Tabella)
        Dim stringaRicerca As String = TxtSearch, stringaRicercaEsatta As String = "", stringaRicercaFinale As String = ""
        Dim TabIsEstesaSql As String = Replace(TabIsEstesa, "'", "''")
        ' Each dotted part is bracketed, while TabIsEstesa and the search text are escaped by
        ' doubling their single quotes.
        Dim TabellaSql As String = QuotaIdentificatore(Tabella)
        'trovo la chiave che riconosce le tabelle
        stringaRicerca = Replace(stringaRicerca, "'", "''")
        ' Runs of whitespace collapse to a single space, so later matches on " -piu- " see single
        ' spaces.
        stringaRicerca = System.Text.RegularExpressions.Regex.Replace(stringaRicerca, "\s+$?", " ") 'tolgo gli spazi doppi
        If InStr(stringaRicerca, "-piu-") Then
            stringaRicercaEsatta = "1"
            stringaRicercaFinale = stringaRicerca.Replace("" & Chr(34) & " -piu- " & Chr(34) & "", " AND ")
            stringaRicercaFinale = stringaRicercaFinale.Replace("" & Chr(34) & "-piu-" & Chr(34), " AND ")
            stringaRicercaFinale = stringaRicercaFinale.Replace("-piu-", " AND ")
            If stringaRicercaFinale.StartsWith(CChar(Chr(34))) And stringaRicercaFinale.EndsWith("" & Chr(34)) Then
                stringaRicercaFinale = Left(stringaRicercaFinale, stringaRicercaFinale.Length - 1)
                stringaRicercaFinale = Right(stringaRicercaFinale, stringaRicercaFinale.Length - 1)
            End If
        ElseIf stringaRicerca.StartsWith(CChar(Chr(34))) And stringaRicerca.EndsWith("" & Chr(34)) Then
            stringaRicercaEsatta = "0"
            stringaRicercaFinale = stringaRicerca
        Else
            stringaRicercaEsatta = "2"
            stringaRicercaFinale = stringaRicerca
        End If
        ' The DataTable name ends with the current millisecond (0–999), for example
        ' "CRM_NOTE_437".
        NomeTab = Tabella & "_" & Now.Millisecond.ToString()
#Region "tabelle con dati concatenati"
        Select Case Tabella.ToUpper
            ' These two attribute tables hold rows for several entities, so their results are also
            ' filtered on P.TABELLA = TabIsEstesa.
            Case "CRM_ATTRIBUTIVALORE", "CRM_ATTRIBUTIMATVALORE"
                Select Case stringaRicercaEsatta
                    Case 0, 1
                        strSQL = "SELECT " & Ritorno & " as CRM_CHIAVETAB" & " FROM " & TabellaSql & " AS P INNER JOIN " &
                                 "CONTAINSTABLE(" & TabellaSql & ", *, '" & stringaRicercaFinale & "',LANGUAGE 'Italian') AS t ON P." & CampoChiave & " = t.[Key] " &
                                 "WHERE (P.TABELLA = '" & TabIsEstesaSql & "') ORDER BY t.Rank DESC"
                    Case 2
                        strSQL = "SELECT " & Ritorno & " as CRM_CHIAVETAB" & " FROM " & TabellaSql & " AS P INNER JOIN " &
                                 "FREETEXTTABLE(" & TabellaSql & ", *, '" & stringaRicercaFinale & "',LANGUAGE 'Italian') AS t ON P." & CampoChiave & " = t.[Key] " &
                                 "WHERE (P.TABELLA = '" & TabIsEstesaSql & "') ORDER BY t.Rank DESC"
                End Select
            Case Else
                Select Case stringaRicercaEsatta
                    Case 0, 1
                        strSQL = "SELECT " & Ritorno & " as CRM_CHIAVETAB" & " FROM " & TabellaSql & " AS P INNER JOIN " &
                                 "CONTAINSTABLE(" & TabellaSql & ", *, '" & stringaRicercaFinale & "', LANGUAGE 'Italian') AS t ON P." & CampoChiave & " = t.[KEY] " &
                                 "ORDER BY t.RANK DESC"
                    Case 2
                        strSQL = "SELECT " & Ritorno & " as CRM_CHIAVETAB" & " FROM " & TabellaSql & " AS P INNER JOIN " &
                                 "FREETEXTTABLE(" & TabellaSql & ", *, '" & stringaRicercaFinale & "', LANGUAGE 'Italian') AS t ON P." & CampoChiave & " = t.[KEY] " &
                                 "ORDER BY t.RANK DESC"
                End Select
        End Select
#End Region
        DTScreen = Myutil.getDataTable(CommandType.Text, strSQL, NomeTab, "FullTextFunc.vb R.120", SessionID, "")
        Return DTScreen
    End Function
    
    ''' <summary>
    ''' GetDTlinq dt1 dt2
    ''' </summary>
    Public Function GetDTlinq(dt1 As DataTable, dt2 As DataTable) As DataTable
        ' Union with DataRowComparer.Default compares rows field by field, so a row found in both
        ' tables appears only once.
        Dim dt As New DataTable, DTall = dt1.AsEnumerable().Union(dt2.AsEnumerable(), DataRowComparer.Default)
        Try
            dt = DTall.CopyToDataTable
        Catch ex As Exception
            dt = Nothing 'nessuna riga: restituisco Nothing
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Brackets each part of a dotted name and doubles any "]" inside it, so dbo.Tab]x becomes
    ''' [dbo].[Tab]]x].
    ''' </summary>
    Private Function QuotaIdentificatore(nome As String) As String
        Dim parti As String() = nome.Split("."c)
        For i As Integer = 0 To parti.Length - 1
            parti(i) = "[" & parti(i).Replace("]", "]]") & "]"
        Next
        Return String.Join(".", parti)
    End Function

End Class
