Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.ServiceModel
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports System.Linq
Imports General

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ScriptService()>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class Menu
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Every composed single-item link is appended here with a leading "/". Nothing in this file
    ''' reads the list back.
    ''' </summary>
    Dim _list As New List(Of String)
    ''' <summary>
    ''' Used only to look up the user row by SID at the start of getMenu.
    ''' </summary>
    Dim _wslogin As New Login
    ''' <summary>
    ''' This is the data helper that every query in this file goes through. getMenu, AddMenuItems
    ''' and PermessiMenu each reassign its ConnectionString and DataBase before querying, so its
    ''' state is whatever the last caller set.
    ''' </summary>
    Dim _myUtil As New General.General

    ''' <summary>
    ''' _userId, _superUser, _userSid, _userGruppo and _userDominio are filled by getMenu.
    ''' AddMenuItems and PermessiMenu read them later, so getMenu must run first on the same
    ''' instance; before that they hold 0 or Nothing.
    ''' </summary>
    Private _userId As Integer
    Private _superUser As String
    Private _userSid As String
    Private _userGruppo As Integer
    Private _userDominio As Integer
    ''' <summary>
    ''' Nothing in this file assigns it, so every single-type link built here ends in "_0", for
    ''' example "mnu=12_0".
    ''' </summary>
    Private _idMenu As Integer = 0 'Id della voce di menu corrente


    ''' <summary>
    ''' Supplies DataConn and dbTypeData, which getMenu copies into _myUtil.
    ''' </summary>
    Public GridSettings As New ParamGriglie
    Private MyUtil As General.General
    ''' <summary>
    ''' Builds MyUtil from fresh settings. getMenu and the methods it calls work through _myUtil,
    ''' not MyUtil.
    ''' </summary>
    Public Sub New()
        GridSettings = New ParamGriglie
        MyUtil = New General.General(GridSettings)
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData
    End Sub
    ''' <summary>
    ''' Lets the caller inject both the settings and the helper. The new ParamGriglie created first
    ''' is replaced on the next line by grdstt.
    ''' </summary>
    Public Sub New(ByVal grdstt As ParamGriglie, ByVal util As General.General)
        GridSettings = New ParamGriglie
        GridSettings = grdstt
        MyUtil = util
    End Sub

    Public Function Version() As String
        Return "1.0.0"
    End Function

    ''' <summary>
    ''' One node of the tree that getMenu serializes with Json.NET. Children starts as an empty
    ''' list, so callers can Add to it without a null check. Empty properties serialize as null.
    ''' </summary>
    <Serializable()>
    Public Class MenuItem
        Public Sub New()
            Children = New List(Of MenuItem)()
        End Sub
        Public Property Id As String
        Public Property Text As String
        Public Property Image As String
        Public Property Url As String
        Public Property Iframe As String
        Public Property Children As List(Of MenuItem)
    End Class

    ''' <summary>
    ''' Builds the whole menu for one user and returns it as a JSON array of MenuItem. It loads the
    ''' user by SID and caches the three ACL tables in fields. Each top-level palette row goes
    ''' through PermessiMenu, and AddMenuItems then builds its subtree. If no user row is found, the
    ''' result is "[]". userGrpuppo must parse as an Int32, or Convert.ToInt32 throws.
    ''' </summary>
    Public Function getMenu(ByVal userSid As String, ByVal userGrpuppo As String) As String
        Dim dati As DataTable
        Dim ItemLista As MenuItem
        Dim arrayLista As New List(Of MenuItem)
        Dim dtMenu As DataTable

        Dim hasPermesso As Boolean

        'Inizializzo dati di connessione
        _myUtil.ConnectionString = GridSettings.DataConn
        _myUtil.DataBase = GridSettings.dbTypeData

        dati = _wslogin.getDatiUtenteBySID(userSid)
        _userSid = userSid

        ' Everything below depends on the user row. With no match, arrayLista stays empty and the
        ' method serializes "[]".
        If dati.Rows.Count > 0 Then
            _superUser = dati.Rows(0)("USER_SUPER").ToString()
            _userId = Convert.ToInt32(dati.Rows(0)("USER_ID"))
            _userGruppo = Convert.ToInt32(userGrpuppo)
            _userDominio = Convert.ToInt32(dati.Rows(0)("USER_DOMINIO"))
            ' The three ACL tables are loaded whole and kept in fields. PermessiMenu counts rows
            ' in them for every item, so they must be loaded before the first PermessiMenu call,
            ' and they stay the same for the rest of this build.
            ACLDomini = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_MENU_DominiACL", "TotPermessiD", "Menu.vb R.64", "", "")
            ACLGruppi = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_MENU_GruppiACL", "TotPermessiG", "Menu.vb R.65", "", "")
            ACLUtenti = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_MENU_UsersACL", "TotPermessiU", "Menu.vb R.66", "", "")

            ' Top-level palettes, returned in Ordine order; that order carries through to the JSON
            ' array.
            dtMenu = _myUtil.getDataTable(CommandType.Text, "SELECT *  FROM CRM_MENULaterale ORDER BY Ordine", "dtMenu", "Menu.vb", "", "")

            If dtMenu.Rows.Count > 0 Then
                Dim i = 0
                For Each dr As DataRow In dtMenu.Rows
                    'Controllo dei permessi 
                    hasPermesso = PermessiMenu(_userId, Convert.ToInt32(dr("id")), True)
                    If hasPermesso Then
                        ItemLista = New MenuItem
                        ItemLista.Id = "MAIN_" & dr("id").ToString() & ""
                        ItemLista.Image = dr("Immagine").ToString()
                        ItemLista.Text = dr("TestoVisualizzato").ToString()
                        ' Passing -1 as the parent makes AddMenuItems load the root items whose
                        ' IdPaletta is this palette's id.
                        ItemLista.Children = AddMenuItems(-1, CInt(dr("Id")))
                        'Se esiste iframeLink lo aggiungo come children neutro per avere il riferimento nel sitema
                        If Not IsDBNull(dr("iFrameLink")) And dr("iFrameLink").ToString.Trim <> "" Then
                            ' The iframe link becomes the last child, a node with only Iframe set
                            ' and no Id, Text or Url.
                            ItemLista.Children.Add(New MenuItem With {.Iframe = dr("iFrameLink").ToString.Trim})
                        End If
                        arrayLista.Add(ItemLista)
                    End If
                Next
            End If
        End If

        ' An empty list serializes as "[]".
        Return JsonConvert.SerializeObject(arrayLista)

    End Function

    ''' <summary>
    ''' ACLDomini, ACLGruppi and ACLUtenti are filled once per getMenu call and read only by
    ''' PermessiMenu's counts.
    ''' </summary>
    Dim ACLDomini As DataTable
    Dim ACLGruppi As DataTable
    Dim ACLUtenti As DataTable
    ''' <summary>
    ''' Recursively builds the children of one node. With IdPadre = -1 it loads the root items of
    ''' palette IdPaletta. Otherwise it loads the items under IdPadre whose IdPaletta is -1. Each
    ''' visible item either recurses again or, for type D, expands into one item per row of its own
    ''' query. Every call in this file omits parentQS, so outputQS ends up empty.
    ''' </summary>
    Private Function AddMenuItems(ByVal IdPadre As Integer, ByVal IdPaletta As Integer, Optional ByVal parentQS As String = "") As List(Of MenuItem)
        Dim arrayLista2 As New List(Of MenuItem)
        Dim hasPermesso As Boolean
        Dim outputQS As String = parentQS
        ' Any existing mnu key is removed so that a fresh one can be appended. For example,
        ' "?a=1&mnu=5_0&b=2" becomes "?a=1&b=2&" in the loop and "?a=1&b=2" after the TrimEnd.
        Dim arrParams As String() = outputQS.Split("&")
        If outputQS <> "" Then
            outputQS = ""
            For Each sKEy As String In arrParams
                If Not sKEy.StartsWith("mnu=") And Not sKEy.StartsWith("?mnu=") Then
                    outputQS = outputQS & sKEy & "&"
                End If
            Next
        End If

        outputQS = outputQS.TrimEnd("&")

        ' Any exception in the body, including a failing condition compile or a missing dynamic
        ' query, ends the walk. The items gathered so far are returned.
        Try
            Dim connParams = New ParamGriglie
            Dim dr As DataRow
            Dim filtroCondition As String
            Dim ks As New StringBuilder


            Dim dsMenu As DataTable

            Dim Filtro As String = ""
            Dim ValorePar As String
            Dim itm As DataRow
            Dim tPar As DataTable

            Dim LinkComplete As String
            Dim ItemLista2 As MenuItem

            Dim m As System.Text.RegularExpressions.Match

            'Inizializzo dati di connessione
            _myUtil.ConnectionString = connParams.DataConn
            ' The connection comes from a fresh ParamGriglie here, not from GridSettings.
            _myUtil.DataBase = connParams.dbTypeData

            ' The first branch lists the roots of a palette; the else branch lists the children of
            ' a parent item that carry no palette.
            If IdPadre = -1 Then
                dsMenu = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_MENU WHERE IdPadre =" & IdPadre.ToString & " AND IdPaletta = " & IdPaletta.ToString() & " ORDER BY ORDINE", "dsMenu", "Menu.vb", "", "")
            Else
                dsMenu = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_MENU WHERE IdPadre =" & IdPadre.ToString & " AND IdPaletta = -1 ORDER BY ORDINE", "dsMenu", "Menu.vb", "", "")
            End If

            If dsMenu.Rows.Count > 0 Then
                For Each dr In dsMenu.Rows
                    'Controllo dei permessi 
                    hasPermesso = PermessiMenu(_userId, Convert.ToInt32(dr("id")), False)
                    If hasPermesso Then
                        'Gestione delle condizioni
                        If Not IsDBNull(dr("Condizioni")) AndAlso dr("Condizioni") <> "" Then
                            filtroCondition = CStr(dr("Condizioni"))
                            filtroCondition = filtroCondition.Replace("{SSuperUser}", _superUser)
                            filtroCondition = filtroCondition.Replace("{SUserId}", _userId)
                        Else
                            filtroCondition = "True"
                        End If

                        ' The literal "True" short-circuits past compilation. Nome becomes the
                        ' generated function's name, so it must be a valid VB identifier.
                        If filtroCondition = "True" OrElse CheckCondition(filtroCondition, dr("Nome").ToString()) Then
                            ' Only "S" (single) and "D" (dynamic) produce items. Rows of any other
                            ' type are skipped with their whole subtree.
                            Select Case dr("TipoMenu").ToString.ToUpper()
                                Case "S" 'Singolo - 
                                    If Not IsDBNull(dr("Link")) AndAlso dr("Link") <> "" Then
                                        ' Filtro always ends up either exactly "?" or a query
                                        ' prefix ending in "&", ready for the mnu key to be
                                        ' appended.
                                        If outputQS.StartsWith("?") Then
                                            Filtro = outputQS & "&"
                                        Else
                                            If String.IsNullOrEmpty(outputQS) Then
                                                Filtro = "?"
                                            Else
                                                Filtro = "?" & outputQS & "&"
                                            End If
                                        End If
                                        'Recupero eventuali parametri del link composto dinamicamente
                                        If dr("Parametrizzato") = 1 Then
                                            tPar = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_MENUParametri WHERE IdMenu=" & dr("Id").ToString(), "dtPar", "Menu.vb R.124", "", "")
                                            For Each itm In tPar.Rows
                                                Select Case itm("Tipo").ToString
                                                    Case "A" 'Tratto un parametro proveniente dall' Application
                                                    Case "Q" 'Se il parametro è di tipo querystring ne imposto il valore se già presente, altrimenti lo aggiungo
                                                        If Filtro.Contains(itm("Campo") + "=") Then
                                                            Filtro = Filtro.Replace(itm("Campo") + "=", itm("Campo") + "=" + itm("Valore"))
                                                        Else
                                                            Filtro += itm("Campo") + "=" + itm("Valore") + "&"
                                                        End If

                                                    Case "S" 'Il parametro è di tipo session
                                                End Select
                                            Next
                                            tPar.Dispose()
                                        End If
                                        ' If Link is "page.aspx" and Filtro is "?", the result is
                                        ' "page.aspx?mnu=12_0". With Filtro "?t=2&", it becomes
                                        ' "page.aspx?t=2&mnu=12_0".
                                        LinkComplete = dr("Link").ToString + IIf(Filtro = "?", "?mnu=" & dr("Id").ToString & "_" & _idMenu.ToString, Filtro & "mnu=" & dr("Id").ToString & "_" & _idMenu.ToString)
                                        _list.Add("/" & LinkComplete)
                                        ItemLista2 = New MenuItem
                                        ItemLista2.Id = "MAIN_" & dr("id").ToString() & ""
                                        ItemLista2.Image = dr("Immagine").ToString()
                                        ItemLista2.Text = dr("TestoVisualizzato").ToString()
                                        ItemLista2.Url = LinkComplete
                                        ' A linked item takes as children the root items of the
                                        ' palette whose id equals this item's Id.
                                        ItemLista2.Children = AddMenuItems(-1, CInt(dr("Id")))
                                        arrayLista2.Add(ItemLista2)
                                    Else
                                        ItemLista2 = New MenuItem
                                        ItemLista2.Id = "MAIN_" & dr("id").ToString() & ""
                                        ItemLista2.Image = dr("Immagine").ToString()
                                        ItemLista2.Text = dr("TestoVisualizzato").ToString()
                                        ItemLista2.Url = "#"
                                        ' An item without a link gets "#" as its Url and takes the
                                        ' rows under it via IdPadre, with IdPaletta -1.
                                        ItemLista2.Children = AddMenuItems(CInt(dr("Id")), CInt(dr("IdPaletta")))
                                        arrayLista2.Add(ItemLista2)
                                    End If
                                ' The first parameter of type 'D' holds SQL text, and each row it
                                ' returns becomes one menu item. If no such parameter exists,
                                ' Rows(0) throws and the outer Catch returns the partial list.
                                Case "D" 'Dinamico
                                    'Recupero criterio dinamico
                                    Dim criterioDyn As String
                                    Dim tSource As DataTable = _myUtil.getDataTable(CommandType.Text, "SELECT Valore FROM CRM_MENUParametri WHERE Tipo='D' AND IdMenu=" & dr("Id").ToString(), "dtPar", "Menu.vb R.166", "", "")
                                    'Preparo il sql dinamico
                                    Dim tDyn As DataTable = _myUtil.getDataTable(CommandType.Text, tSource.Rows(0)("Valore"), "dtDynMenu", "Menu.vb R.167", "", "")
                                    'Recupero gli eventuali altri parametri
                                    tSource = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_MENUParametri WHERE Tipo<>'D' AND IdMenu=" & dr("Id").ToString(), "dtPar", "Menu.vb R.169", "", "")
                                    Dim LinkTemp As String
                                    Dim f As Int32 = 0
                                    ' f counts the dynamic rows from 0 and becomes the second part
                                    ' of each item's mnu value.
                                    For Each itm In tDyn.Rows
                                        LinkTemp = dr("Link")
                                        If outputQS.StartsWith("?") Then
                                            Filtro = outputQS & "&"
                                        Else
                                            If String.IsNullOrEmpty(outputQS) Then
                                                Filtro = "?"
                                            Else
                                                Filtro = "?" & outputQS & "&"
                                            End If
                                        End If
                                        For Each tr As DataRow In tSource.Rows
                                            criterioDyn = tr("Tipo").ToString
                                            Select Case criterioDyn
                                                Case "A" 'Tratto un parametro proveniente dall' Application
                                                Case "Q" 'Se il parametro è di tipo querystring ne imposto il valore se già presente, altrimenti lo aggiungo
                                                    ' Unlike the single case, the key only counts as
                                                    ' present when it is preceded by "&" or "?".
                                                    If Filtro.Contains("&" + tr("Campo") + "=") Or Filtro.Contains("?" + tr("Campo") + "=") Then
                                                        Filtro = Filtro.Replace(tr("Campo") + "=", tr("Campo") + "=" + tr("Valore"))
                                                    Else
                                                        Filtro += tr("Campo") + "=" + tr("Valore") + "&"
                                                    End If
                                                Case "S" 'Il parametro è di tipo session
                                            End Select
                                        Next

                                        'comporre passando i parametri
                                        LinkTemp = LinkTemp & Filtro

                                        ' When Filtro is just "?", nothing is substituted and no
                                        ' mnu key is added. For example, Link "lista.aspx" yields
                                        ' "lista.aspx?" for every row.
                                        If Filtro <> "?" Then
                                            ' Each {@column} token is replaced by that column's
                                            ' value in the current dynamic row, for example
                                            ' "det.aspx?id={@Codice}&" with Codice = 42 becomes
                                            ' "det.aspx?id=42&". Replace changes every occurrence,
                                            ' and the search restarts from the beginning each
                                            ' time.
                                            m = System.Text.RegularExpressions.Regex.Match(LinkTemp, "{@\w*}")
                                            While m.Success
                                                'se l'tm è del tipo { @param } lo sostituisce con il valore della colonna param della riga dinamica
                                                ValorePar = m.Value.Replace("{", "").Replace("@", "").Replace("}", "")
                                                LinkTemp = LinkTemp.Replace(m.Value, itm(ValorePar).ToString)
                                                m = System.Text.RegularExpressions.Regex.Match(LinkTemp, "{@\w*}")
                                            End While

                                            'se l'tm è del tipo { A|Nome Chiave } restituisce il relativo valore in Application, se è del tipo { S|Nome Chiave } il relativo valore in sessione
                                            m = System.Text.RegularExpressions.Regex.Match(LinkTemp, "{[S|Q|A]\|\w*}")
                                            While m.Success
                                                ValorePar = m.Value.Replace("{", "").Replace("}", "")
                                                Select Case ValorePar.Split("|")(0)
                                                    Case "A"
                                                        ValorePar = Application(ValorePar.Split("|")(1)).ToString
                                                    Case "Q"
                                                    Case "S"
                                                        ValorePar = Session(ValorePar.Split("|")(1))
                                                End Select
                                                LinkTemp = LinkTemp.Replace(m.Value, ValorePar)
                                                m = System.Text.RegularExpressions.Regex.Match(LinkTemp, "{[S|Q|A]\|\w*}")
                                            End While
                                            ' The dynamic mnu value uses the row index, so rows 0
                                            ' and 1 of item 12 get "mnu=12_0" and "mnu=12_1".
                                            LinkTemp = LinkTemp & "mnu=" & dr("Id").ToString & "_" & f.ToString
                                        End If


                                        If Not IsDBNull(dr("Link")) AndAlso dr("Link") <> "" Then
                                            ItemLista2 = New MenuItem
                                            ItemLista2.Id = "MAIN_" & dr("id").ToString() & ""
                                            ItemLista2.Image = dr("Immagine").ToString()
                                            ' TestoVisualizzato holds a column name, and the text
                                            ' is read from that column of the dynamic row.
                                            ItemLista2.Text = itm(dr("TestoVisualizzato").ToString)
                                            ItemLista2.Url = LinkTemp
                                            ItemLista2.Children = AddMenuItems(-1, CInt(dr("Id")))
                                            arrayLista2.Add(ItemLista2)
                                        Else
                                            ItemLista2 = New MenuItem
                                            ItemLista2.Id = "MAIN_" & dr("id").ToString() & ""
                                            ItemLista2.Image = dr("Immagine").ToString()
                                            ItemLista2.Text = itm(dr("TestoVisualizzato").ToString)
                                            ItemLista2.Url = "#"
                                            ' Both branches recurse with AddMenuItems(-1, Id);
                                            ' only Url differs, being "#" when Link is empty.
                                            ItemLista2.Children = AddMenuItems(-1, CInt(dr("Id")))
                                            arrayLista2.Add(ItemLista2)
                                        End If

                                        f = f + 1
                                    Next
                                    tDyn.Dispose()
                                    tSource.Dispose()

                            End Select
                        End If

                    End If
                Next
            End If

            Return arrayLista2
        Catch ex As Exception
            Return arrayLista2
        End Try
    End Function

    ''' <summary>
    ''' Shared by all instances and requests, so each access happens under SyncLock. It maps name
    ''' plus condition to the compiled method.
    ''' </summary>
    Private Shared _conditionCache As New Dictionary(Of String, MethodInfo)

    ''' <summary>
    ''' Evaluates a VB boolean expression by compiling it into an in-memory assembly as the return
    ''' value of a parameterless Shared function, then invoking that function. The compiled method
    ''' is cached, so a repeated name and condition pair is invoked without recompiling.
    ''' </summary>
    Private Function CheckCondition(ByVal condition As String, ByVal name As String) As Boolean
        Dim CodeObject As VBCodeProvider = New VBCodeProvider
        Dim ParamObject As New CodeDom.Compiler.CompilerParameters()
        Dim Assy As String
        Dim ResultObject As CodeDom.Compiler.CompilerResults
        Dim newClass As Type
        Dim Method As MethodInfo
        Dim Result As Boolean
        Dim namespaceName As String

        ' The line feed keeps pairs distinct. Name "a" with condition "bc" and name "ab" with
        ' condition "c" would otherwise both give "abc".
        Dim cacheKey As String = name & ControlChars.Lf & condition
        SyncLock _conditionCache
            If _conditionCache.TryGetValue(cacheKey, Method) Then
                Return CType(Method.Invoke(Nothing, Nothing), Boolean)
            End If
        End SyncLock

        ' Tick counts make the namespace and class names of each compilation distinct.
        namespaceName = DateAndTime.Now.Ticks.ToString()

        ParamObject.GenerateExecutable = False
        ParamObject.GenerateInMemory = True

        ' For name "Voce1" and condition "7 > 10", this produces Namespace nsN, Class classN and
        ' Function Voce1() As Boolean with Return (7 > 10), where N is the tick count.
        Assy = _
          "Imports System" & Environment.NewLine & _
          "Namespace ns" & namespaceName & Environment.NewLine & _
          "Public Class class" & namespaceName & Environment.NewLine & _
          "Public Shared Function " & name & "() As Boolean" & Environment.NewLine & _
          "Return (" & condition & ")" & Environment.NewLine & _
          "End Function" & Environment.NewLine & _
          "End Class" & Environment.NewLine & _
          "End Namespace"

        ResultObject = CodeObject.CompileAssemblyFromSource(ParamObject, Assy)

        ' Any compile error throws; inside AddMenuItems this is caught and ends the walk.
        If ResultObject.Errors.Count > 0 Then
            Throw New ArgumentOutOfRangeException("Invalid Expression - please use something VB could evaluate")
        End If

        newClass = ResultObject.CompiledAssembly.GetType("ns" & namespaceName & ".class" & namespaceName)
        Method = newClass.GetMethod(name)
        ' Two threads can compile the same key at once. The last store wins, and both methods
        ' return the same value.
        SyncLock _conditionCache
            _conditionCache(cacheKey) = Method
        End SyncLock

        Result = CType(Method.Invoke(Nothing, Nothing), Boolean)

        Return Result
    End Function

    ''' <summary>
    ''' Decides whether one item or palette is shown. If no ACL row in any table names it, it is
    ''' visible. Otherwise the first matching user row decides, then the group row, then the domain
    ''' row, and with none of these the item is hidden. The choice between IdPaletta and IdMenu
    ''' matching follows paletta.
    ''' </summary>
    Private Function PermessiMenu(ByVal userId As Integer, ByVal idMenu As Integer, ByVal paletta As Boolean) As Boolean
        'id come id Menu
        'Verifica dei cdc associati all'utente
        Dim connParams = New ParamGriglie()
        Dim dtMenu As DataTable
        Dim Totrighe As Integer
        Dim x As Boolean = True
        Dim IdMenuItem As Integer = idMenu

        'Inizializzo dati di connessione
        _myUtil.ConnectionString = connParams.DataConn
        _myUtil.DataBase = connParams.dbTypeData

        'Controllo se non è assegnato nessun permesso da Id Menu o Id PALETTA se no è attivo
        'Per dominio
        Totrighe = 0

        If paletta Then
            ' These counts cover every user, group and domain, not just the current ones. For
            ' example, item 5 with a single group row for another group gives Totrighe = 1, so the
            ' lookups below run.
            Totrighe = ACLDomini.AsEnumerable().Where(Function(r) IsDBNull(r("IdPaletta")) = False).Count(Function(r) r("IdPaletta") = IdMenuItem.ToString)
            'Per Gruppo
            Totrighe += ACLGruppi.AsEnumerable().Where(Function(r) IsDBNull(r("IdPaletta")) = False).Count(Function(r) r("IdPaletta") = IdMenuItem.ToString)

            'Per Utente
            Totrighe += ACLUtenti.AsEnumerable().Where(Function(r) IsDBNull(r("IdPaletta")) = False).Count(Function(r) r("IdPaletta") = IdMenuItem.ToString)

        Else
            Totrighe = ACLDomini.AsEnumerable().Where(Function(r) IsDBNull(r("IdMenu")) = False).Count(Function(r) r("IdMenu") = IdMenuItem.ToString)
            'Per Gruppo
            Totrighe += ACLGruppi.AsEnumerable().Where(Function(r) IsDBNull(r("IdMenu")) = False).Count(Function(r) r("IdMenu") = IdMenuItem.ToString)

            'Per Utente
            Totrighe += ACLUtenti.AsEnumerable().Where(Function(r) IsDBNull(r("IdMenu")) = False).Count(Function(r) r("IdMenu") = IdMenuItem.ToString)
        End If


        ' Once an item appears in any ACL, it is restricted. In the example above, this user then
        ' finds no user, group or domain row, and x becomes False.
        If Totrighe > 0 Then
            If paletta Then
                dtMenu = _myUtil.getDataTable(CommandType.Text, "SELECT id, UserId, IdPaletta, IdMenu, Attivo FROM CRM_MENU_UsersACL WHERE (IdPaletta = " & IdMenuItem.ToString & ") AND UserId = " & userId.ToString(), "dtMenu", "Menu.vb", "", "")
            Else
                dtMenu = _myUtil.getDataTable(CommandType.Text, "SELECT id, UserId, IdPaletta, IdMenu, Attivo FROM CRM_MENU_UsersACL WHERE (IdMenu = " & IdMenuItem.ToString & ") AND UserId = " & userId.ToString(), "dtMenu", "Menu.vb", "", "")
            End If

            If dtMenu.Rows.Count > 0 Then
                ' Only the first matching row's Attivo is read, so with duplicate rows the order
                ' the query returns decides.
                x = Convert.ToBoolean(dtMenu.Rows(0)("attivo"))
            Else
                'Gruppo
                If paletta Then
                    dtMenu = _myUtil.getDataTable(CommandType.Text, "SELECT id, IdGruppo, IdPaletta, IdMenu, Attivo FROM CRM_MENU_GruppiACL WHERE (IdPaletta = " & IdMenuItem.ToString & ") AND IdGruppo = " & _userGruppo.ToString(), "dtMenu", "Menu.vb", "", "")
                Else
                    dtMenu = _myUtil.getDataTable(CommandType.Text, "SELECT id, IdGruppo, IdPaletta, IdMenu, Attivo FROM CRM_MENU_GruppiACL WHERE (IdMenu = " & IdMenuItem.ToString & ") AND IdGruppo = " & _userGruppo.ToString(), "dtMenu", "Menu.vb", "", "")
                End If

                If dtMenu.Rows.Count > 0 Then
                    x = Convert.ToBoolean(dtMenu.Rows(0)("attivo"))
                Else
                    'Dominio
                    If paletta Then
                        dtMenu = _myUtil.getDataTable(CommandType.Text, "SELECT id, IdDominio, IdPaletta, IdMenu, Attivo FROM CRM_MENU_DominiACL WHERE (IdPaletta = " & IdMenuItem.ToString & ") AND IdDominio = " & _userDominio.ToString(), "dtMenu", "Menu.vb", "", "")
                    Else
                        dtMenu = _myUtil.getDataTable(CommandType.Text, "SELECT id, IdDominio, IdPaletta, IdMenu, Attivo FROM CRM_MENU_DominiACL WHERE (IdMenu = " & IdMenuItem.ToString & ") AND IdDominio = " & _userDominio.ToString(), "dtMenu", "Menu.vb", "", "")
                    End If


                    If dtMenu.Rows.Count > 0 Then
                        x = Convert.ToBoolean(dtMenu.Rows(0)("attivo"))
                    Else
                        x = False
                    End If
                End If
            End If
            ' dtMenu is always assigned in this branch, so it can be disposed here.
            dtMenu.Dispose()
        Else
            x = True
        End If

        Return x
    End Function
End Class
