Imports System.Web
Imports Wcf_WsClasses.InternalUtility
Imports System.Web.SessionState
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Web.Services.Protocols

Partial Public Class WcfUtility
    Implements IDisposable
#Region "Metodi di accesso ai dati"
    ''' <summary>
    ''' Builds one in-memory table for a mixed scope. It loads each child scope configured for the
    ''' scope, in ORDINE order, and left-joins each child onto the rows gathered so far. Every
    ''' column ends up named "childScope.field". Computed CRM_CHIAVETAB and CRM_DOMINIO columns are
    ''' then added, the filter, sort and key are applied in memory, and the columns can be cut down
    ''' to fieldSelect. Any exception is logged with the last step number, and the caller receives
    ''' Nothing.
    ''' </summary>
    Public Function GetAmbitoMisto(UserSID As String, fieldSelect As String(), ambito As String, filtro As String, filterKeys As String()(), lingua As String, Sessionst As SessionState.HttpSessionState, setDrp As Boolean, key As String) As DataTable
        ' ctr is set to a new step number as the work advances, so the log written by the Catch
        ' shows where a failure happened.
        Dim ctr As Integer = 0
        Try
            Dim DicIsEstesa As New System.Collections.Generic.Dictionary(Of String, Boolean)
            Dim DicCampichiave As New System.Collections.Generic.Dictionary(Of String, String)

            Dim miautility As New InternalUtility
            Dim dtAmbTmp As DataTable
            Dim dtFinal As DataTable = Nothing
            Dim dtTemp As DataTable
            Dim dtLoad As DataTable
            Dim t As DataTable
            Dim lstLstjoin As New List(Of List(Of String))
            Dim myLst As List(Of String)
            Dim k As Integer = 0
            Dim className As String = ""
            Dim guid As String
            Dim myName As String
            Dim tab_v As String = ""
            Dim campo As String = ""
            Dim campoLoad As String = ""
            Dim filtroAddizionale As String = ""
            Dim selStmp As String = ""
            Dim stp As String = ""
            Dim lstFieldLoad As New List(Of String)
            Dim lstFieldLoadTmp As List(Of String)
            Dim myDs As New DataSet
            ctr = 1
            ' The join code generated below uses LINQ query syntax, so the provider is given a
            ' compiler version that supports it.
            Dim d As New Dictionary(Of String, String)
            d.Add("CompilerVersion", "v3.5")
            Dim c As New Microsoft.VisualBasic.VBCodeProvider(d)
            ctr = 2
            Dim cp As New System.CodeDom.Compiler.CompilerParameters
            cp.GenerateExecutable = False
            cp.GenerateInMemory = True
            ctr = 3
            ' These are the references the generated source needs: DataTable types, LINQ
            ' operators, and the AsEnumerable and Field extensions from DataSetExtensions.
            cp.ReferencedAssemblies.Add("System.Data.dll")
            cp.ReferencedAssemblies.Add("System.Core.dll")
            cp.ReferencedAssemblies.Add("System.Xml.dll")
            cp.ReferencedAssemblies.Add("System.Data.DataSetExtensions.dll")
            ctr = 4
            ' These are the child scopes of this mixed scope, with their connection type, database
            ' type and grid filter. Row order matters: the first row becomes the base table and
            ' each later row is joined onto it. Row n's AMBITO_FIGLIO is also read later as the
            ' column prefix for lstLstjoin(n).
            Dim dtAmbitiMisti As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT CRM_AMBITI_MISTI.ID, AMBITO_FIGLIO, TIPOCONN, TIPODB, FILTROGRIGLIA FROM CRM_AMBITI_MISTI INNER JOIN TABGRIGLIE ON CRM_AMBITI_MISTI.AMBITO_FIGLIO = TABGRIGLIE.MENUGRIGLIA WHERE AMBITO_MISTO = '" & Replace(ambito, "'", "''") & "' ORDER BY ORDINE", "dtAmbiti", "Griglia.ascx.vb r1765", Sessionst.SessionID, Sessionst("UserId"))
            ctr = 5
            ' The CAMPO values of these key definition rows are combined into the CRM_CHIAVETAB
            ' expression after all joins.
            Dim dtAmbitiMistiKey As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI_MISTI_KEY WHERE AMBITO = '" & Replace(ambito, "'", "''") & "' ORDER BY ORDINE", "dtAmbitiKey", "Griglia.ascx.vb r1807", Sessionst.SessionID, Sessionst("UserId"))
            ctr = 6
            Dim mi As System.Reflection.MethodInfo
            Dim rowsJoin As IEnumerable(Of DataRow)
            For Each dr As DataRow In dtAmbitiMisti.Rows
                ' The tick count gives each pass its own namespace, class and method names for the
                ' generated code.
                guid = Now.Ticks.ToString
                myName = "GetData" & guid
                ' lstLstjoin(k) collects the fields of the k-th child scope, so its index stays in
                ' step with k and with the rows of dtAmbitiMisti.
                lstLstjoin.Add(New List(Of String))
                lstFieldLoadTmp = New List(Of String)
                myLst = New List(Of String)
                ' These are the field definitions (TABELLA, CODICE, TIPOLOGIA) of the sheet
                ' template configured for this child scope.
                t = miautility.getAllFieldForSheetByModules(CStr(MyUtil.QueryScalar(CommandType.Text, "SELECT TPLSCHEDA FROM TABGRIGLIE WHERE MENUGRIGLIA = '" + dr("AMBITO_FIGLIO") + "'", "Griglia.ascx.vb r1777", Sessionst.SessionID, "")))
                ctr = 7
                ' These are the join definitions of this child: the already loaded
                ' AMBITO_1.CAMPO_AMBITO_1 is matched to this child's CAMPO_AMBITO_2.
                dtAmbTmp = MyUtil.getDataTable(CommandType.Text, "SELECT AMBITO_1,CAMPO_AMBITO_1,CAMPO_AMBITO_2 FROM CRM_AMBITI_MISTI_JOIN WHERE IDPADRE = '" & dr("ID").ToString & "'", "dtAmbiti", "Griglia.ascx.vb r1765", Sessionst.SessionID, Sessionst("UserId"))
                ctr = 8

                ' This child's own join fields are upper-cased here so they are always fetched,
                ' even when fieldSelect does not request them.
                Dim lstStr As List(Of String) = (From j As DataRow In dtAmbTmp.AsEnumerable Select j("CAMPO_AMBITO_2").ToString.ToUpper).ToList
                ctr = 9

                For Each drField As DataRow In t.Rows
                    ctr = 10
                    ' Both dictionaries cache by upper-cased table name across all child scopes,
                    ' so each table is looked up once. An extended table gets a "v" prefix in
                    ' every qualified name built below.
                    If Not DicIsEstesa.ContainsKey(drField("TABELLA").ToString.ToUpper) Then DicIsEstesa.Add(drField("TABELLA").ToString.ToUpper, miautility.getIsEstesa(drField("TABELLA")))
                    ctr = 11
                    If Not DicCampichiave.ContainsKey(drField("TABELLA").ToString.ToUpper) Then DicCampichiave.Add(drField("TABELLA").ToString.ToUpper, MyUtil.QueryScalar(CommandType.Text, "SELECT UPPER(CAMPICHIAVE) FROM CRM_DEF_TABELLE_MODULI WHERE NOMETABELLA = '" + drField("TABELLA") + "'", "Wcfutility.vb r1493", "", ""))
                    ctr = 12
                    ' A field with TIPOLOGIA 0, 1 or 4 is taken when fieldSelect names it, when it
                    ' is one of this child's join fields, when it is CRM_CHIAVETAB, or when the
                    ' filter text mentions TABELLA.CODICE. For example, field NOME of extended
                    ' table ANAG in child scope CLI is matched as the upper-cased
                    ' "CLI.VANAG.NOME".
                    If (drField("TIPOLOGIA") = 0 OrElse drField("TIPOLOGIA") = 1 OrElse drField("TIPOLOGIA") = 4) AndAlso ((fieldSelect IsNot Nothing AndAlso fieldSelect.Any(Function(e) e = (dr("AMBITO_FIGLIO") & "." & IIf(DicIsEstesa(drField("TABELLA").ToUpper), "v", "") & drField("TABELLA") & "." & drField("CODICE")).toupper)) OrElse lstStr.Contains((IIf(DicIsEstesa(drField("TABELLA").ToUpper), "v", "") + drField("TABELLA") + "." + drField("CODICE")).toupper) OrElse drField("CODICE").ToString.ToUpper = "CRM_CHIAVETAB" OrElse filtro.ToUpper.Contains((drField("TABELLA") + "." + drField("CODICE")).ToUpper)) Then
                        ctr = 13
                        ' A field goes to lstLstjoin(k) and is read from the source when the
                        ' connection type is D or N, when the field is neither CRM_CHIAVETAB nor
                        ' _DRANOBEX_INS, or when the table's key field is CRM_CHIAVETAB itself.
                        ' Otherwise it goes to myLst and is computed locally after the fetch.
                        If dr("TIPOCONN") = "D" OrElse dr("TIPOCONN") = "N" OrElse Not (drField("CODICE").ToString.ToUpper = "CRM_CHIAVETAB" OrElse drField("CODICE").ToString.ToUpper = "_DRANOBEX_INS") OrElse DicCampichiave(drField("TABELLA").ToString.ToUpper) = "CRM_CHIAVETAB" Then
                            ctr = 14
                            lstLstjoin(k).Add(IIf(DicIsEstesa(drField("TABELLA").ToUpper), "v", "") + drField("TABELLA") + "." + drField("CODICE"))
                            ctr = 15
                        Else
                            myLst.Add(IIf(DicIsEstesa(drField("TABELLA").ToUpper), "v", "") + drField("TABELLA") + "." + drField("CODICE"))
                            ctr = 16
                        End If
                        lstFieldLoadTmp.Add(IIf(DicIsEstesa(drField("TABELLA").ToUpper), "v", "") + drField("TABELLA") + "." + drField("CODICE"))
                        ctr = 17
                    End If
                Next

                filtroAddizionale = dr("FILTROGRIGLIA").ToString
                ctr = 18
                ' The placeholders {0}, {1} and so on in FILTROGRIGLIA are filled from the k-th
                ' row of filterKeys, with each value quoted by QuotaValoreFiltro. Without such a
                ' row the filter is used as stored.
                If filterKeys IsNot Nothing AndAlso filterKeys.Length >= k + 1 Then
                    filtroAddizionale = String.Format(filtroAddizionale, filterKeys(k).Select(Function(v) QuotaValoreFiltro(v, dr)).ToArray())
                    ctr = 19
                End If
                ' For the first child scope, a key replaces the grid filter with a prefix match on
                ' the main table's CRM_CHIAVETAB, using the key text before the first underscore.
                If k = 0 AndAlso Not String.IsNullOrEmpty(key) Then
                    ctr = 20
                    Dim tabPrincipale As String = GetTabPrincipale(UserSID, dr("AMBITO_FIGLIO"), "", False).ToUpper
                    ctr = 21
                    ' OrElse binds more loosely than AndAlso, so doubled quotes are used for D, or
                    ' for W with TIPODB 1.
                    Dim apice As Object = IIf(dr("TIPOCONN") = "D" OrElse dr("TIPOCONN") = "W" AndAlso dr("TIPODB") = 1, "''", "'")
                    ctr = 22
                    Dim c1 As String = "+"
                    ctr = 23
                    ' For example, key "AB'C_12" on a connection that uses single quotes gives "
                    ' AND TAB.CRM_CHIAVETAB LIKE 'AB''C%'". With doubled quotes, the delimiters
                    ' become '' and the inner quote becomes four quotes.
                    filtroAddizionale = " AND " + ((IIf(DicIsEstesa(tabPrincipale), "v", "") + tabPrincipale) + ".CRM_CHIAVETAB") + " LIKE " + apice + key.Split("_")(0).Replace("'", CStr(apice) & CStr(apice)) + "%" + apice
                ElseIf String.IsNullOrEmpty(key) AndAlso filterKeys IsNot Nothing AndAlso filterKeys.Length >= k + 1 Then
                    filtroAddizionale = String.Format(dr("FILTROGRIGLIA").ToString, filterKeys(k).Select(Function(v) QuotaValoreFiltro(v, dr)).ToArray())
                    ctr = 24
                End If
                ' This fetches the chosen fields of this child scope, using the filter built
                ' above.
                dtTemp = GetDatiByFields(Sessionst("UserSID"), dr("AMBITO_FIGLIO"), lstLstjoin(k), filtroAddizionale, 0, 0, "", False, lingua, False, True)
                ctr = 25
                ' Each locally computed field is added as an expression column when the fetched
                ' table lacks it. It is then appended to lstLstjoin(k) so the join output carries
                ' it.
                For Each s As String In myLst
                    ctr = 26
                    If Not (dtTemp.Columns.Contains(s)) Then
                        dtTemp.Columns.Add(s)
                        ctr = 27
                        Dim cc As String = s.Split(".")(1).ToUpper
                        Select Case cc
                            Case "CRM_DOMINIO"
                                ctr = 28
                                dtTemp.Columns(s).Expression = Sessionst("UserDom").ToString
                            Case "CRM_CHIAVETAB"
                                ctr = 29
                                ' The query turns the comma list in CAMPICHIAVE into a
                                ' concatenation expression. For example, table T with CAMPICHIAVE
                                ' "A,B" yields
                                ' "CONVERT(T.A,'System.String')+CONVERT(T.B,'System.String')".
                                Dim chiave As String = CStr(MyUtil.QueryScalar(CommandType.Text, "SELECT'CONVERT(' + NOMETABELLA + '.' + REPLACE(CAMPICHIAVE,',',',''System.String'')+CONVERT(' +NOMETABELLA+'.') + ',''System.String'')' FROM CRM_DEF_TABELLE_MODULI WHERE NOMETABELLA = '" & s.Split(".")(0) & "'", "WcfUtility.vb r1069", Sessionst.SessionID, ""))
                                ctr = 30
                                ' When the key list already includes CRM_CHIAVETAB, no expression
                                ' is set and the added column holds no values.
                                If Not chiave.ToUpper.Contains("CRM_CHIAVETAB") Then
                                    ctr = 31
                                    dtTemp.Columns(s).Expression = CStr(MyUtil.QueryScalar(CommandType.Text, "SELECT'CONVERT(' + NOMETABELLA + '.' + REPLACE(CAMPICHIAVE,',',',''System.String'')+CONVERT(' +NOMETABELLA+'.') + ',''System.String'')' FROM CRM_DEF_TABELLE_MODULI WHERE NOMETABELLA = '" & s.Split(".")(0) & "'", "WcfUtility.vb r1069", Sessionst.SessionID, ""))
                                End If
                        End Select
                    End If
                    ctr = 32
                    lstLstjoin(k).Add(IIf(miautility.getIsEstesa(s.Split(".")(0)), "v", "") + s)
                Next
                ' The first child scope becomes the base table, and its columns are renamed to
                ' "AMBITO_FIGLIO.column": "ANAG.NOME" in scope CLI becomes "CLI.ANAG.NOME". Later
                ' joins read t1 columns by that prefixed name.
                If k = 0 Then
                    dtFinal = New DataTable
                    dtFinal = dtTemp.Copy
                    ctr = 33
                    For Each col As DataColumn In dtTemp.Columns
                        ctr = 34
                        If Not dtFinal.Columns.Contains(dr("AMBITO_FIGLIO") + "." + col.ColumnName) Then dtFinal.Columns(col.ColumnName).ColumnName = dr("AMBITO_FIGLIO") + "." + col.ColumnName
                    Next
                Else
                    ' For each later child scope, VB source for a left outer join is generated.
                    ' Each dtFinal row (t1) is grouped with its matching dtTemp rows (t2), and
                    ' DefaultIfEmpty(dr) supplies a blank dtTemp row where nothing matches, so no
                    ' dtFinal row is lost.
                    className = "Imports System" & Environment.NewLine
                    className = className & "Imports System.Collections.Generic" & Environment.NewLine
                    className = className & "Imports System.Linq" & Environment.NewLine
                    className = className & "Imports System.Data" & Environment.NewLine
                    className = className & "Namespace NmspTemp" & guid & Environment.NewLine
                    className = className & "Public Class Cls" & guid & Environment.NewLine
                    className = className & "Public Shared Function " & myName & "(Byval dtFinal as DataTable, Byval dtTemp as DataTable, Byval dtLoad as DataTable) As Object" & Environment.NewLine
                    className = className & "Dim dr As DataRow = dtTemp.NewRow " & Environment.NewLine
                    className = className & "Dim myObj As Object" & Environment.NewLine
                    className = className & "myObj = (From t1 In dtFinal.AsEnumerable() _" & Environment.NewLine
                    className = className & "Group Join t2 In dtTemp.AsEnumerable() _" & Environment.NewLine
                    ctr = 35
                    Dim cr As System.CodeDom.Compiler.CompilerResults
                    Dim join1, join2 As String
                    ' Each join definition adds one key pair, the first with On and the rest with
                    ' And. Both sides are compared as text, with Nothing read as "" and only the
                    ' part before the first ";" kept, so "12;x" matches "12".
                    For i As Integer = 0 To dtAmbTmp.Rows.Count - 1
                        join1 = "t1.Field(Of Object)(""" & dtAmbTmp.Rows(i)("AMBITO_1").ToString & "." & dtAmbTmp.Rows(i)("CAMPO_AMBITO_1").ToString & """)"
                        ctr = 36
                        join2 = "t2.Field(Of Object)(""" & dtAmbTmp.Rows(i)("CAMPO_AMBITO_2").ToString & """)"
                        ctr = 37
                        If i = 0 Then
                            className = className & "On If(" & join1 & " IsNot Nothing, " & join1 & ".ToString(), """").Split("";"")(0) "
                            ctr = 38
                        Else
                            className = className & "And If(" & join1 & " IsNot Nothing, " & join1 & ".ToString(), """").Split("";"")(0) "
                            ctr = 39
                        End If
                        className = className & "Equals If(" & join2 & " IsNot Nothing, " & join2 & ".ToString(), """").Split("";"")(0) "
                        ctr = 40
                    Next
                    className = className & " Into Group _" & Environment.NewLine
                    ctr = 41
                    className = className & "From t2 In Group.DefaultIfEmpty(dr) _ " & Environment.NewLine
                    ctr = 42
                    ' Each joined pair becomes a dtLoad row through LoadDataRow, with
                    ' acceptChanges set to False.
                    className &= "Select dtLoad.LoadDataRow(New Object() { "
                    dtLoad = New DataTable
                    ctr = 43
                    ' Values and dtLoad columns are emitted in the same order, scope by scope.
                    ' Fields of earlier scopes come from t1 under their "scope.field" names, and
                    ' fields of the current scope come from t2 under their plain names. Every
                    ' dtLoad column is named "scope.field", so the next pass can read them all
                    ' from t1.
                    For n As Integer = 0 To lstLstjoin.Count - 1
                        campoLoad = dtAmbitiMisti.Rows(n)("AMBITO_FIGLIO")
                        ctr = 44
                        For Each fld As String In lstLstjoin(n)
                            If n = k Then
                                tab_v = "t2"
                                campo = fld
                                ctr = 44
                            Else
                                tab_v = "t1"
                                campo = campoLoad & "." & fld
                                ctr = 45
                            End If
                            className = className & tab_v & ".Field(Of Object)(""" & campo & """),"
                            ctr = 46
                            dtLoad.Columns.Add(campoLoad & "." & fld)
                            ctr = 47
                        Next
                    Next
                    className = className.TrimEnd(","c) & " }, False))" & Environment.NewLine
                    className = className & "return myObj" & Environment.NewLine
                    className = className & "End Function" & Environment.NewLine
                    className = className & "End Class" & Environment.NewLine
                    className &= "End Namespace"
                    ctr = 48
                    ' Compile errors are logged together with the full generated source and then
                    ' thrown, which sends control to the Catch and returns Nothing.
                    cr = c.CompileAssemblyFromSource(cp, className)
                    If cr.Errors.Count > 0 Then
                        ctr = 49
                        For Each ce As System.CodeDom.Compiler.CompilerError In cr.Errors
                            MyUtil.ScriviLog(General.General.MessageType.Errore, "Compilazione Script VB Ambito Misto", ce.ErrorText & vbCrLf & vbCrLf & className, "LINE: " & ce.Line.ToString & ", COL" & ce.Column.ToString, Sessionst.SessionID, "", "")
                        Next
                        ctr = 50
                        Throw New ArgumentOutOfRangeException("VB Compiler error - " & cr.Errors.Count.ToString & " errors")
                    End If
                    ctr = 51
                    ' The method is located through its unique namespace and class names and
                    ' invoked as a shared method, with no instance.
                    mi = cr.CompiledAssembly.GetType("NmspTemp" & guid & ".Cls" & guid).GetMethod(myName)
                    rowsJoin = mi.Invoke(Nothing, New Object() {dtFinal, dtTemp, dtLoad})
                    ctr = 52
                    ' CopyToDataTable throws on an empty sequence, so when there are no rows an
                    ' empty clone of dtLoad keeps the full column set for the later steps. The
                    ' returned query is deferred, so Any and CopyToDataTable each run it.
                    If rowsJoin.Any Then
                        dtFinal = rowsJoin.CopyToDataTable
                    Else
                        dtFinal = dtLoad.Clone
                    End If
                End If
                k = k + 1
            Next
            ctr = 53
            ' For example, key rows with CAMPO A and B build "ISNULL(A, '{NULL}') + '___' +
            ' ISNULL(B, '{NULL}')". The Substring then removes the trailing 11-character " + '___'
            ' + ".
            Dim strCh As String = ""
            For Each r As DataRow In dtAmbitiMistiKey.Rows
                strCh += "ISNULL(" + r("CAMPO") + ", '{NULL}')" + " + '___' + "
            Next
            ctr = 54
            ' With no key rows the string is empty and Substring throws, which ends in the Catch.
            strCh = strCh.Substring(0, strCh.Length - 11)
            ctr = 55
            ' With no child scope rows, dtFinal is still Nothing here, which also ends in the
            ' Catch.
            dtFinal.Columns.Add("CRM_CHIAVETAB")
            dtFinal.Columns("CRM_CHIAVETAB").Expression = strCh
            ctr = 56
            dtFinal.Columns.Add("CRM_DOMINIO")
            dtFinal.Columns("CRM_DOMINIO").Expression = Sessionst("UserDom")
            dtFinal.TableName = "Contenuto"
            ctr = 57
            ' This makes string comparisons in the Select filters below case-insensitive.
            dtFinal.CaseSensitive = False

            Dim f As String = ""
            ' A filter wrapped in {} or [] is read as JSON name/value pairs. The values whose
            ' names are not in keyList are joined into the filter with spaces, in dictionary
            ' order.
            If Not ((filtro.StartsWith("{") AndAlso filtro.EndsWith("}")) OrElse (filtro.StartsWith("[") AndAlso filtro.EndsWith("]"))) Then
                f = filtro
                ctr = 58
            Else
                Dim rg As Dictionary(Of String, String) = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, String))(filtro)
                ctr = 59
                Dim keyList As String() = New String() {"IDG", "IDLISTA", "NOMELISTA", "IDACLSCELTO", "TYPERIC", "LASTROW", "MNU"}
                For Each k1 In rg.Keys
                    If Not keyList.Contains(k1.ToUpper) Then
                        f = f & " " & rg(k1)
                    End If
                    ctr = 60
                Next
            End If
            If Not String.IsNullOrEmpty(f) Then
                ctr = 61
                ' A "$" splits the text into a filter and a sort list. For example, " AND X >
                ' 1$NOME DESC;DATA" selects with "1=1  AND X > 1" and sorts by ORDER_0 (NOME)
                ' DESC, then ORDER_1 (DATA) ASC.
                If f.Contains("$") Then
                    Dim ordine As String() = f.Split("$")(1).Split(";")
                    Dim str As String = ""
                    Dim str1 As String = ""
                    ctr = 62
                    For i As Integer = 0 To ordine.Length - 1
                        str1 = ordine(i).ToUpper
                        ' Each sort term becomes a computed ORDER_i column, because Select sorts
                        ' by column names. That column stays in the result unless fieldSelect
                        ' drops it.
                        dtFinal.Columns.Add("ORDER_" & i.ToString)
                        ctr = 63
                        If str1.ToUpper.EndsWith(" DESC") Then
                            dtFinal.Columns("ORDER_" & i.ToString).Expression = str1.Replace(" DESC", "")
                            str = str & "ORDER_" & i.ToString & " DESC,"
                        Else
                            dtFinal.Columns("ORDER_" & i.ToString).Expression = str1.Replace(" ASC", "")
                            str = str & "ORDER_" & i.ToString & " ASC,"
                        End If
                        ctr = 64
                    Next
                    str = str.TrimEnd(",")
                    ' The filter is appended after "1=1 ", so it must begin with a connector such
                    ' as AND. Doubled quotes are reduced to single ones first.
                    Dim dr() As DataRow = dtFinal.Select("1=1 " & f.Split("$")(0).Replace("''", "'"), str)
                    ctr = 65
                    ' CopyToDataTable needs at least one row. With none, the rows are cleared and
                    ' the schema is kept.
                    If dr IsNot Nothing AndAlso dr.Count > 0 Then
                        dtFinal = dr.CopyToDataTable
                        ctr = 66
                    Else
                        dtFinal.Rows.Clear()
                        ctr = 67
                    End If
                Else
                    Dim dr() As DataRow = dtFinal.Select("1=1 " & f.Replace("''", "'"))
                    ctr = 68
                    If dr IsNot Nothing AndAlso dr.Count > 0 Then
                        dtFinal = dr.CopyToDataTable
                        ctr = 69
                    Else
                        dtFinal.Rows.Clear()
                        ctr = 70
                    End If
                End If
                dtFinal.TableName = "Contenuto"
            End If
            ctr = 71
            ' Here the key must equal CRM_CHIAVETAB exactly, unlike the prefix match used when the
            ' first scope was fetched.
            If Not String.IsNullOrEmpty(key) Then
                Dim dr() As DataRow = dtFinal.Select("CRM_CHIAVETAB = '" & key.ToString.Replace("'", "''") & "'")
                If dr IsNot Nothing AndAlso dr.Count > 0 Then
                    dtFinal = dr.CopyToDataTable
                    ctr = 72
                Else
                    dtFinal.Rows.Clear()
                    ctr = 73
                End If
                dtFinal.TableName = "Contenuto"
            End If
            ' Only the requested columns plus the two computed ones are kept. Every name must
            ' exist in dtFinal, or ToTable throws.
            If fieldSelect IsNot Nothing Then
                Dim dv As DataView = New DataView(dtFinal)
                Dim l As List(Of String) = fieldSelect.ToList
                ctr = 74
                l.Add("CRM_CHIAVETAB")
                l.Add("CRM_DOMINIO")
                fieldSelect = l.ToArray
                dtFinal = dv.ToTable("Contenuto", False, fieldSelect)
            End If
            dtAmbitiMisti.Dispose()
            dtAmbitiMistiKey.Dispose()
            dtTemp.Dispose()
            If dtLoad IsNot Nothing Then dtLoad.Dispose()
            t.Dispose()
            dtFinal.TableName = "Contenuto"
            ctr = 75
            Return dtFinal
        Catch ex As Exception
            ' The step counter and the scope are logged, and Nothing is returned instead of
            ' rethrowing.
            MyUtil.ScriviLog(General.General.MessageType.Errore, "GetAmbitoMisto - Generic: " & ctr.ToString, ex.Message, "Wcfutility r1785", ambito, "", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This escapes the quotes in one filter value for the child's connection. For example,
    ''' "O'Neil" becomes "O''Neil", or "O''''Neil" for D or for W with TIPODB 1. Nothing stays
    ''' Nothing, and String.Format renders it as empty.
    ''' </summary>
    Private Shared Function QuotaValoreFiltro(valore As String, dr As DataRow) As String
        If valore Is Nothing Then Return Nothing
        Dim apice As String = CStr(IIf(dr("TIPOCONN") = "D" OrElse dr("TIPOCONN") = "W" AndAlso dr("TIPODB") = 1, "''", "'"))
        Return valore.Replace("'", apice & apice)
    End Function
#End Region
End Class
