Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports General
Imports System.Web
Imports System.Web.SessionState
Imports Newtonsoft.Json

''' <summary>
''' Builds the navigation menu tree for one user from CRM_UX_MENU, CRM_UX_MENU_PARAM and
''' CRM_UX_MENU_ACL. The ACL fields are overwritten on every GetMenuUX call.
''' </summary>
Public Class MenuUX

    Private _list As New List(Of String)
    Private _wslogin As New Login
    Private _myUtil As New General.General
    Public GridSettings As New General.ParamGriglie
    Private MyUtil As General.General
    Private wcfUtil As New WcfUtility
    Private ACLDomini As DataTable
    Private ACLGruppi As DataTable
    Private ACLUtenti As DataTable
    Private Shared ReadOnly _condizioniCompilate As New Dictionary(Of String, System.Reflection.MethodInfo)

    'Nuovo Costruttore con Stringa di connessione dentro ParametriGriglie
    Public Sub New()

        GridSettings = New General.ParamGriglie
        MyUtil = New General.General(GridSettings)
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)
        wcfUtil = New WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)

    End Sub

    'Costruttore con un oggetto General.General e GridsParameter già creati
    Public Sub New(grdstt As General.ParamGriglie, util As General.General)

        GridSettings = grdstt
        MyUtil = util
        wcfUtil = New WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)

    End Sub

    Public Function Version() As String

        Return "1.0.0"

    End Function

    ''' <summary>
    ''' Returns the JSON menu tree for the user with this SID. An unknown SID gives "[]".
    ''' </summary>
    Public Function GetMenuUX(ByVal userSid As String, ByVal userGrpuppo As String) As String

        _myUtil.ConnectionString = GridSettings.DataConn
        _myUtil.DataBase = GridSettings.dbTypeData

        ' Later code reads the session keys UserId, UserGruppo, UserDom and SuperUser, so the session
        ' is filled before any menu is built.
        Dim Session As HttpSessionState = wcfUtil.CreateHttpContext(userSid).Session
        Dim DtUser As DataTable = _wslogin.getDatiUtenteBySID(userSid)

        Dim m_menu As New List(Of MenuItemUX)


        ' With no user row, the list stays empty.
        If DtUser.Rows.Count > 0 Then

            wcfUtil.RiempiSessione(DtUser, Session)

            ' The ACL tables are loaded once per call into instance fields. PermessiMenu reads
            ' them, so it only works after this point.
            ACLDomini = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UX_MENU_ACL WHERE TypeEntity = 'DOM'", "TotPermessiD", "Menu.vb R.64", "", "")
            ACLGruppi = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UX_MENU_ACL WHERE TypeEntity = 'GRP'", "TotPermessiG", "Menu.vb R.65", "", "")
            ACLUtenti = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UX_MENU_ACL WHERE TypeEntity = 'USR'", "TotPermessiU", "Menu.vb R.66", "", "")

            ' Root entries have IdPadre = -1, which matches the -1 passed below.
            Dim DtMenu As DataTable = _myUtil.getDataTable(CommandType.Text, "SELECT *  FROM CRM_UX_MENU ORDER BY Ordine", "dtMenu", "Menu.vb", "", "")
            Dim dtPar As DataTable = _myUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_UX_MENU_PARAM", "dtPar", "Menu.vb R.124", "", "")

            m_menu = AddMenuItems(DtMenu, dtPar, DtUser, Session, -1, "")

        End If

        ' If AddMenuItems returned Nothing, this produces "null" instead of a list.
        Return JsonConvert.SerializeObject(m_menu)

    End Function

    ''' <summary>
    ''' Builds the entries whose parent is IdPadre, skipping those that fail the ACL check or their
    ''' condition. Path accumulates the Ids from the root, like "/mnu_3_0/mnu_7_0".
    ''' </summary>
    Private Function AddMenuItems(ByVal DtMenu As DataTable, ByVal DtParam As DataTable, ByVal DtUser As DataTable, ByVal Session As HttpSessionState, ByVal IdPadre As Integer, ByVal Path As String, Optional ByVal ParentQS As String = "") As List(Of MenuItemUX)

        Dim ris As New List(Of MenuItemUX)

        Dim menuAbilitato As Boolean
        Dim mnuParentQS As String = ParentQS
        Dim arrQS() As String = mnuParentQS.Split("&")

        'Tolgo Id menù dalla query string ereditata da padre
        '------------------------
        If mnuParentQS <> "" Then

            mnuParentQS = ""
            For Each qs As String In arrQS

                ' Both "mnu=" and "?mnu=" are checked because the first segment keeps the leading
                ' "?". Example: "?a=1&mnu=5_0&b=2" becomes "?a=1&b=2" after the TrimEnd.
                If (Not qs.StartsWith("mnu=")) AndAlso (Not qs.StartsWith("?mnu=")) Then
                    mnuParentQS = mnuParentQS & qs & "&"
                End If

            Next

        End If

        mnuParentQS = mnuParentQS.TrimEnd("&")
        '------------------------

        Try

            Dim sqlStr As New StringBuilder

            Dim condition As String
            Dim Querystring As String = ""
            Dim tipoMenu As String
            Dim DtMenuFiltered As DataTable

            'Controlli per capire se il testo (o il link nel caso che dipende da una query) è dinamico. 
            'Se il dataset non è vuoto ed esiste almeno una chiave non composta solo da una lettera, allora va valorizzata

            Dim m As Match
            Dim UserId As String = ""

            'Se la colonna condizioni è vuota allora il record va inserito e visualizzato

            _myUtil.ConnectionString = GridSettings.DataConn
            _myUtil.DataBase = GridSettings.dbTypeData

            ' Rows keep the Ordine order of the query, so siblings appear in that order.
            Dim dtQuery As EnumerableRowCollection(Of DataRow) = (From row In DtMenu
                                                                  Where row("IdPadre") = IdPadre
                                                                  Select row)

            If dtQuery.Count > 0 Then

                DtMenuFiltered = dtQuery.CopyToDataTable

            Else

                ' With no children, an empty list is returned rather than Nothing.
                DtMenuFiltered = New DataTable

            End If

            If DtMenuFiltered.Rows.Count > 0 Then

                For Each dtMenuRow As DataRow In DtMenuFiltered.Rows

                    menuAbilitato = PermessiMenu(Session, Convert.ToInt32(dtMenuRow("id")))

                    If menuAbilitato Then

                        'Controllo che la condition sia vuota o vada validata
                        If (Not IsDBNull(dtMenuRow("Condizioni"))) AndAlso dtMenuRow("Condizioni") <> "" Then

                            condition = dtMenuRow("Condizioni")
                            ' Session values are pasted in as raw text, so after substitution they
                            ' must still form valid VB source.
                            condition = condition.Replace("{SSuperUser}", Session("SuperUser"))
                            condition = condition.Replace("{SUserId}", Session("UserId"))

                        Else
                            condition = "True"
                        End If

                        ' Only the exact text "True" skips compilation. Any other non-empty
                        ' condition is compiled.
                        If condition = "True" OrElse CheckCondition(condition, dtMenuRow("Nome").ToString()) Then

                            'Controllo se è un menu statico o dinamico e, nel caso sia dinamico, che tipo di menu dinamico è
                            '---------------------------------
                            tipoMenu = dtMenuRow("TipoMenu").ToString.ToUpper
                            Select Case tipoMenu
                                Case "S"

                                    'Menu statico

                                    If (Not IsDBNull(dtMenuRow("Link"))) AndAlso dtMenuRow("Link") <> "" Then

                                        'Controllo se ci sl menu ha un link; vado a modificare la URL dell'hyperlink
                                        If mnuParentQS.StartsWith("?") Then
                                            Querystring = mnuParentQS & "&"
                                        Else
                                            If String.IsNullOrEmpty(mnuParentQS) Then
                                                Querystring = "?"
                                            Else
                                                Querystring = "?" & mnuParentQS & "&"
                                            End If
                                        End If

                                        ' Controllo se ci sono parametri da storare per l'id menu in esame
                                        If DtParam.AsEnumerable().Count(Function(r) r("IdMenu") = dtMenuRow("Id").ToString) > 0 Then

                                            Dim dtParamFiltered As DataTable = (From row In DtParam
                                                                                Where row("IdMenu") = dtMenuRow("Id").ToString).CopyToDataTable

                                            For Each Params As DataRow In dtParamFiltered.Rows


                                                ' Only "Q" rows contribute to a static link. "A" and
                                                ' "S" rows add nothing here.
                                                Select Case Params("Tipo").ToString
                                                    Case "A"
                                                        Continue For

                                                    Case "Q"

                                                        'Controllo siasse già presente il campo tra i parameti; in tal caso sostituisco il valore con l'ultimo passato a livello di tabella
                                                        If Querystring.Contains("&" & Params("Campo") & "=") Or Querystring.Contains("?" & Params("Campo") & "=") Then
                                                            Querystring = SostituisciValoreQS(Querystring, Params("Campo").ToString, Params("Valore").ToString)
                                                        Else
                                                            Querystring += Params("Campo") & "=" & Params("Valore") & "&"
                                                        End If

                                                    Case "S"

                                                End Select

                                            Next
                                            ' - FINE Controllo se ci sono parametri da storare per l'id menu in esame --'

                                            dtParamFiltered.Dispose()

                                        End If

                                        'Costruisco l'url finale che verrà assegnata all'hyperlink e cerco le corrispondenze nella tabella CRM_UX_MENU_PARAM

                                        Dim LinkMenuStatico As String

                                        ' Both branches give Link & "?...mnu=<Id>_0". Example:
                                        ' "Clienti.aspx" for menu 7 with no parameters gives
                                        ' "Clienti.aspx?mnu=7_0".
                                        LinkMenuStatico = dtMenuRow("Link").ToString & IIf(Querystring = "?", "?mnu=" & dtMenuRow("Id").ToString & "_" & 0.ToString, Querystring & "mnu=" & dtMenuRow("Id").ToString & "_" & 0.ToString)

                                        _list.Add("/" & LinkMenuStatico)

                                        Dim submenu As New MenuItemUX
                                        ' Static entries always use index 0, so their Ids match
                                        ' the mnu_<Id>_<index> format of dynamic entries.
                                        submenu.Id = "mnu_" & dtMenuRow("id").ToString & "_" & 0.ToString
                                        submenu.Path = Path & "/" & submenu.Id
                                        submenu.Image = dtMenuRow("Icona").ToString
                                        submenu.Text = GetTestoVisualizzato(dtMenuRow("TestoVisualizzato").ToString)
                                        submenu.Url = LinkMenuStatico
                                        ' Children are the rows whose IdPadre equals this Id.
                                        ' IdPadre links must form a tree, because a cycle would
                                        ' recurse without end.
                                        submenu.Children = AddMenuItems(DtMenu, DtParam, DtUser, Session, dtMenuRow("Id"), submenu.Path)

                                        ris.Add(submenu)

                                    Else

                                        Dim LinkMenuStatico As String
                                        LinkMenuStatico = "#"

                                        Dim submenu As New MenuItemUX
                                        submenu.Id = "mnu_" & dtMenuRow("id").ToString & "_" & 0.ToString
                                        submenu.Path = Path & "/" & submenu.Id
                                        submenu.Image = dtMenuRow("Icona").ToString
                                        submenu.Text = GetTestoVisualizzato(dtMenuRow("TestoVisualizzato").ToString)
                                        submenu.Url = LinkMenuStatico
                                        submenu.Children = AddMenuItems(DtMenu, DtParam, DtUser, Session, dtMenuRow("Id"), submenu.Path)
                                        ris.Add(submenu)


                                    End If


                                Case "D"

                                    'Menu dinamico
                                    '----------------------------+

                                    Dim stmpDynMenu As String


                                    ' A dynamic menu needs a parameter row of Tipo "D" whose
                                    ' Valore is the SQL text to run. If there is no such row,
                                    ' CopyToDataTable throws on the empty sequence and this level
                                    ' returns Nothing.
                                    stmpDynMenu = DtParam.AsEnumerable.Where(Function(r) r("Tipo") = "D" And r("IdMenu") = dtMenuRow("Id").ToString()).CopyToDataTable.Rows(0)("Valore")

                                    ' Each row returned by the stored query becomes one sibling
                                    ' menu entry.
                                    Dim dtDynMenu As DataTable = _myUtil.getDataTable(CommandType.Text, stmpDynMenu, "dtDynMenu", "Menu.vb R.167", "", "")
                                    ' With no non-"D" parameter rows, an empty table with the
                                    ' same columns is used.
                                    Dim dynParamRows As IEnumerable(Of DataRow) = DtParam.AsEnumerable.Where(Function(r) r("Tipo") <> "D" And r("IdMenu") = dtMenuRow("Id").ToString())
                                    Dim dtDynMenuParam As DataTable = If(dynParamRows.Any(), dynParamRows.CopyToDataTable(), DtParam.Clone())
                                    Dim unionkey As String
                                    Dim intDM = 0

                                    For Each dr As DataRow In dtDynMenu.Rows

                                        'campo "Link" della tabella CRM_UX_Menu
                                        unionkey = dtMenuRow("Link")

                                        'Costruisco l'url finale che verrà assegnata all'hyperlink e cerco le corrispondenze nella tabella CRM_UX_MENU_PARAM

                                        If mnuParentQS.StartsWith("?") Then
                                            Querystring = mnuParentQS & "&"
                                        Else
                                            If String.IsNullOrEmpty(mnuParentQS) Then
                                                Querystring = "?"
                                            Else
                                                Querystring = "?" & mnuParentQS & "&"
                                            End If
                                        End If

                                        ' Controllo se ci sono parametri da storare per l'id menu in esame
                                        For Each Params As DataRow In dtDynMenuParam.Rows

                                            Select Case Params("Tipo").ToString
                                                Case "A"
                                                    Continue For

                                                Case "Q"

                                                    'Controllo siasse già presente il campo tra i parameti; in tal caso sostituisco il valore con l'ultimo passato a livello di tabella
                                                    If Querystring.Contains("&" & Params("Campo") & "=") Or Querystring.Contains("?" & Params("Campo") & "=") Then
                                                        Querystring = SostituisciValoreQS(Querystring, Params("Campo").ToString, Params("Valore").ToString)
                                                    Else
                                                        Querystring += Params("Campo") & "=" & Params("Valore") & "&"
                                                    End If

                                                Case "S"
                                                    'Questa parte è gestita sotto
                                            End Select

                                        Next
                                        ' - FINE Controllo se ci sono parametri da storare per l'id menu in esame --'

                                        'Costruisco l'hyperlink link
                                        unionkey = unionkey & Querystring

                                        '----------------------------+

                                        If (Not IsDBNull(dtMenuRow("Link"))) AndAlso dtMenuRow("Link") <> "" Then

                                            'Va valorizzato il campo Link, dopo averlo concatenato con la stringa della Query che arriva dal menù padre
                                            m = Regex.Match(unionkey, "{@\w*}")
                                            While m.Success

                                                UserId = m.Value.Replace("{", "").Replace("@", "").Replace("}", "")

                                                unionkey = unionkey.Replace(m.Value, dr(UserId).ToString())
                                                m = Regex.Match(unionkey, "{@\w*}")

                                            End While

                                            'Sostituisco i parametri custom ed eventualmente anche @...
                                            m = Regex.Match(unionkey, "{[S|Q|A]\|\w*}")
                                            While m.Success

                                                UserId = m.Value.Replace("{", "").Replace("}", "")

                                                Select Case UserId.Split("|")(0)
                                                    Case "S"
                                                        'Session
                                                        UserId = Session(UserId.Split("|")(1))

                                                    Case "Q"
                                                    Case "A"
                                                    Case Else

                                                End Select

                                                unionkey = unionkey.Replace(m.Value, UserId)
                                                m = Regex.Match(unionkey, "{[S|Q|A]\|\w*}")

                                            End While

                                            'Concateno l'id numerico del menù generico da/con l'ultimo più l'id numerico del menù etichettato
                                            unionkey = unionkey & "mnu=" & dtMenuRow("Id").ToString & "_" & intDM.ToString

                                        End If

                                        If (Not IsDBNull(dtMenuRow("Link"))) AndAlso dtMenuRow("Link") <> "" Then

                                            Dim subMenuLink As New MenuItemUX
                                            subMenuLink.Id = "mnu_" & dtMenuRow("id").ToString & "_" & intDM.ToString
                                            subMenuLink.Path = Path & "/" & subMenuLink.Id
                                            subMenuLink.Image = dtMenuRow("Icona").ToString
                                            ' For dynamic entries, TestoVisualizzato names a
                                            ' column of the query row, and the text comes from
                                            ' that column.
                                            subMenuLink.Text = GetTestoVisualizzato(dr(dtMenuRow("TestoVisualizzato").ToString))
                                            subMenuLink.Url = unionkey
                                            ' Every generated entry recurses with the same menu
                                            ' Id, so each one gets its own copy of the same child
                                            ' subtree.
                                            subMenuLink.Children = AddMenuItems(DtMenu, DtParam, DtUser, Session, dtMenuRow("Id"), subMenuLink.Path, unionkey.Substring(unionkey.IndexOf("?")))
                                            ris.Add(subMenuLink)

                                        Else

                                            Dim subMenuLink As New MenuItemUX
                                            subMenuLink.Id = "mnu_" & dtMenuRow("id").ToString & "_" & intDM.ToString
                                            subMenuLink.Path = Path & "/" & subMenuLink.Id
                                            subMenuLink.Image = dtMenuRow("Icona").ToString
                                            subMenuLink.Text = GetTestoVisualizzato(dr(dtMenuRow("TestoVisualizzato").ToString))
                                            subMenuLink.Url = "#"
                                            subMenuLink.Children = AddMenuItems(DtMenu, DtParam, DtUser, Session, dtMenuRow("Id"), subMenuLink.Path)
                                            ris.Add(subMenuLink)

                                        End If

                                        intDM = intDM + 1

                                    Next

                                    dtDynMenu.Dispose()

                                    dtDynMenuParam.Dispose()


                            End Select
                            '----------------------------+

                        End If

                    End If

                Next

            End If

            Return ris

        Catch ex As Exception

            ' Any failure in this level, or in anything it calls, yields Nothing. For a nested
            ' level this becomes that entry's Children, and at the top it serialises as "null".
            Return Nothing

        End Try

    End Function

    Private Function GetTestoVisualizzato(ByVal text As String) As String

        ' "{{CODE}}" becomes a label span whose code attribute is 'CODE' in single quotes. Any
        ' other text is returned unchanged.
        If text.StartsWith("{{") AndAlso text.EndsWith("}}") Then
            Return "<span drake-label code=""'" & text.Replace("{{", "").Replace("}}", "") & "'""></span>"
        Else
            Return text
        End If

    End Function

    Private Function SostituisciValoreQS(ByVal qs As String, ByVal campo As String, ByVal valore As String) As String

        ' Sostituisce il valore già presente del campo nella query string
        Return Regex.Replace(qs, "(?<=[?&])" & Regex.Escape(campo) & "=[^&]*", Function(mt As Match) campo & "=" & valore)

    End Function

    ''' <summary>
    ''' Compiles the condition as VB source into an in-memory assembly and runs it. The condition
    ''' must be a valid VB Boolean expression, and the menu Nome must be a valid VB identifier
    ''' because it becomes the function name. Each distinct condition is compiled once and then reused.
    ''' </summary>
    Private Function CheckCondition(condition As String, name As String) As Boolean

        Dim chiave As String = name & "|" & condition
        Dim cached As System.Reflection.MethodInfo = Nothing
        SyncLock _condizioniCompilate
            _condizioniCompilate.TryGetValue(chiave, cached)
        End SyncLock
        If cached IsNot Nothing Then
            Return CType(cached.Invoke(Nothing, Nothing), Boolean)
        End If

        Dim provider As New Microsoft.VisualBasic.VBCodeProvider()

        Dim options As New System.CodeDom.Compiler.CompilerParameters()

        ' The tick count makes the namespace and class names for this compilation, and the same
        ' value is used below to look the type up again.
        Dim randnum As String = Now.Ticks.ToString()

        options.GenerateExecutable = False  'You could put
        options.GenerateInMemory = True  'this in a config file

        Dim code As String = "Imports System" & Environment.NewLine &
        "Namespace ns" & randnum & Environment.NewLine &
        "Public Class class" & randnum & Environment.NewLine &
        "Public Shared Function " & name & "() As Boolean" & Environment.NewLine &
        "Return (" & condition & ")" & Environment.NewLine &
        "End Function" & Environment.NewLine &
        "End Class" & Environment.NewLine &
        "End Namespace"

        Dim res As System.CodeDom.Compiler.CompilerResults

        res = provider.CompileAssemblyFromSource(options, code)

        ' On a compile error this throws. The caller's Catch then returns Nothing for the whole
        ' menu level, not just this entry.
        If res.Errors.Count > 0 Then
            Throw New ArgumentOutOfRangeException("Invalid Expression - please use something VB could evaluate")
        End If

        Dim method As System.Reflection.MethodInfo

        method = res.CompiledAssembly.GetType("ns" & randnum & ".class" & randnum).GetMethod(name)

        SyncLock _condizioniCompilate
            _condizioniCompilate(chiave) = method
        End SyncLock

        Return CType(method.Invoke(Nothing, Nothing), Boolean)

    End Function

    ''' <summary>
    ''' Visibility rule. If no ACL row at any level names this menu, it is shown. If any row names
    ''' it, the first matching row wins, checked in the order user, then group, then domain. If no
    ''' row matches, the menu is hidden. Example: menu 12 has only a GRP row for group 3 with
    ''' Enabled = False. It is hidden for group 3, and also for group 4, because nothing matches.
    ''' </summary>
    Private Function PermessiMenu(ByVal Session As Web.SessionState.HttpSessionState, ByVal idMenu As Integer) As Boolean

        ' Verifica se l'utente/gruppo/dominio attivo è abilitato a visualizzare o meno quella voce di menu
        ' cerca il PermessoP più prioritario tra Utente, Gruppo, Dominio
        ' la prima riga dispobile è il permesso da applicare

        Dim ris As Boolean = True

        _myUtil.ConnectionString = GridSettings.DataConn
        _myUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)

        Dim TotPermessi As Integer = 0

        ' 1) cerca il menu 
        ' 2) se non lo trova setta TotPermessi=0 e risposta = True
        ' 3) altrimenti cerca per un utente con quella abilitazione, l'ultimo che trova solo se trova un Utente
        ' 4) altrimenti cerca per un gruppo con quella abilitazione, l'ultimo che trova solo se trova un Crppo
        ' 5) altrimenti cerca per un dominio con quella abilitazione, l'ultimo che trova solo se trova un Dominio

        TotPermessi = ACLDomini.AsEnumerable.Where(Function(r) Not IsDBNull(r("IdMenu"))).Count(Function(r) r("IdMenu") = idMenu.ToString) +
                ACLGruppi.AsEnumerable.Where(Function(r) Not IsDBNull(r("IdMenu"))).Count(Function(r) r("IdMenu") = idMenu.ToString) +
                ACLUtenti.AsEnumerable.Where(Function(r) Not IsDBNull(r("IdMenu"))).Count(Function(r) r("IdMenu") = idMenu.ToString)


        If TotPermessi > 0 Then

            Dim dtQuery As IEnumerable(Of DataRow) = (From row In ACLUtenti
                                                      Where idMenu.ToString = row("IdMenu") _
                                                            And row("IdEntity") = Session("UserId") _
                                                            AndAlso row("TypeEntity") = "USR" _
                                                      Select row)

            'Cerco il permesso a livello utente. La SELECT  sotto è autoesplicativa
            If dtQuery.Count > 0 Then

                ris = Convert.ToBoolean(dtQuery(0)("Enabled"))

            Else

                'Cerco il permesso a livello gruppo. La SELECT  sotto è autoesplicativa
                dtQuery = (From row In ACLGruppi
                           Where idMenu.ToString = row("IdMenu") _
                                 AndAlso row("IdEntity") = Session("UserGruppo") _
                                 AndAlso row("TypeEntity") = "GRP" _
                           Select row)

                If dtQuery.Count > 0 Then

                    ris = Convert.ToBoolean(dtQuery(0)("Enabled"))

                Else

                    'Cerco il permesso a livello dominio. La SELECT  sotto è autoesplicativa
                    dtQuery = (From row In ACLDomini
                               Where idMenu.ToString = row("IdMenu") _
                                     AndAlso row("IdEntity") = Session("UserDom") _
                                     AndAlso row("TypeEntity") = "DOM" _
                               Select row)

                    If dtQuery.Count > 0 Then

                        ris = Convert.ToBoolean(dtQuery(0)("Enabled"))

                    Else

                        ris = False

                    End If

                End If

            End If

        Else
            ris = True
        End If



        Return ris

    End Function

#Region " Classe "

    ''' <summary>
    ''' Shape of each JSON node. Children starts as an empty list, so leaves serialise as []. Iframe
    ''' is never set in this class.
    ''' </summary>
    <Serializable()> _
    Public Class MenuItemUX

        Public Property Id As String
        Public Property Path As String = ""

        Public Property Text As String
        Public Property Image As String

        Public Property Url As String
        Public Property Iframe As String
        Public Property Children As New List(Of MenuItemUX)

    End Class

#End Region

End Class
