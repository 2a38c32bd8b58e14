' Converts an HTML form template into an XML form definition rooted at SCHEDA. Each placeholder
' span has class wtnStyle, a numeric id and attributes such as type, readonly and need. Translate
' finds these spans with a regex and looks up each id in metadata tables fetched through ws. It
' then writes CONTROL elements that alternate LITERAL chunks of the untouched HTML with typed
' controls, and saves the result through GestTemplate. UpdateTpl first strips spans with one id
' from a stored project template, saves that, and then runs Translate. Both constructors build
' GridSettings first, because myutil and ws take their connection data and URL from it.
Imports HtmlAgilityPack
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports System.Xml.Linq
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Web

Public Class HTMLtoTPL
    ''' <summary>
    ''' Database helper built from GridSettings' connection string and database type; Translate uses
    ''' it for the grid query and for error logging.
    ''' </summary>
    Private myutil As General
    ''' <summary>
    ''' Settings loaded for the Cliente/Server pair; source of the connection string, database type
    ''' and web-service URL, and passed to every GestTemplate created here.
    ''' </summary>
    Private GridSettings As ParamGriglie
    ''' <summary>
    ''' Web-service proxy that supplies the metadata DataTables read by Translate and
    ''' getXMLElementByIDForMAttrib; Translate calls Dispose on it after building the XML.
    ''' </summary>
    Private ws As wsUtility.InternalUtility

    ''' <summary>
    ''' GridSettings must be created before myutil and ws, since both are configured from its
    ''' properties.
    ''' </summary>
    Public Sub New(ByVal Cliente As String, ByVal Server As String)
        GridSettings = New ParamGriglie(Cliente, Server, "")
        myutil = New General(GridSettings.DataConn, GridSettings.dbTypeData)
        myutil.ConnectionString = GridSettings.DataConn
        myutil.DataBase = GridSettings.dbTypeData
        ws = New wsUtility.InternalUtility
        ws.Url = GridSettings.UrlwsUtility
    End Sub

    ''' <summary>
    ''' Chains to the two-argument constructor, then keeps the context so Translate can pass the
    ''' session's UserId to SaveTemplate.
    ''' </summary>
    Public Sub New(ByVal Cliente As String, ByVal Server As String, varHttpContext As HttpContext)
        Me.New(Cliente, Server)
        _varHttpContext = varHttpContext
    End Sub

    ''' <summary>
    ''' Stays Nothing when the two-argument constructor is used; Translate then saves with an empty
    ''' user id.
    ''' </summary>
    Private _varHttpContext As HttpContext

    ''' <summary>
    ''' Funzione che aggiorna un template html per rimuovere gli span con id = IdAttr 
    ''' e formatta il testo in modo omogeneo con la funzione Translate
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateTpl(ByVal IdAttr As Integer, ByVal html As String, ByVal pathTosaveXml As String, ByVal pathTosavePrj As String, ByVal title As String, ByVal fileXml As String, ByVal filePrj As String, ByVal _module As String, Optional ByVal UserId As String = "") As String
        Dim newHtml As New HtmlDocument
        Dim gt As New GestTemplate(GridSettings)
        newHtml.LoadHtml(gt.ReadTemplate(filePrj))
        ' SelectNodes yields Nothing rather than an empty collection when no span exists, hence
        ' the guard.
        Dim spanNodes As HtmlNodeCollection = newHtml.DocumentNode.SelectNodes("//span")
        If spanNodes IsNot Nothing Then
            For Each node As HtmlNode In spanNodes
                Dim nodeId As Integer
                ' Spans with no id or a non-numeric id fail TryParse and are kept; with IdAttr =
                ' 12, id "12" is removed and id "abc" stays.
                If Integer.TryParse(node.Id, nodeId) AndAlso nodeId = IdAttr Then
                    node.Remove()
                End If
            Next
        End If
        ' The template is saved before Translate runs, so the span removal persists even when the
        ' translation fails.
        gt.SaveTemplate(newHtml.DocumentNode.OuterHtml, UserId)
        Dim rsTranslate As String = Translate(html, pathTosaveXml, title, fileXml, _module)
        If rsTranslate <> "OK" AndAlso rsTranslate <> "" Then
            Return rsTranslate
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Returns the ids of the regex-matched placeholder spans as a comma-separated string, in
    ''' document order with duplicates kept; for spans with ids 5 and 9 the result is "5,9". The
    ''' result is "" when _module is Nothing or nothing matches. A match with no span whose class is
    ''' exactly wtnStyle contributes "-1".
    ''' </summary>
    Public Function GetCampiInseriti(ByVal html As String, ByVal _module As String) As String
        Dim ris As String = ""
        If _module Is Nothing Then
            Return ris
        End If
        ' Matches an opening SPAN tag whose text before ">" contains wtnStyle followed only by
        ' characters from the class, then lazily takes the content up to the next closing SPAN.
        ' Without RegexOptions.Singleline, placeholders whose content crosses a line break are not
        ' matched. This character class is narrower than the one in Translate, so attribute values
        ' containing characters such as & or # are matched there but not here.
        Dim rg As New Regex("<*.SPAN[^>]*(?<=wtnStyle[A-z 0-9""={}/.?'(),;\-]*?)>(.*?)<*./SPAN*.>", RegexOptions.IgnoreCase)
        Dim mc As MatchCollection = rg.Matches(html)
        If mc.Count > 0 Then
            For Each myMatch As Match In mc
                ris += getIdColonna(myMatch.Value) & ","
            Next
        End If
        ' Drops the separator added after the last id; with no matches ris is already "" and stays
        ' so.
        If ris.EndsWith(",") Then
            ris = ris.Substring(0, ris.Length - 1)
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Funzione che effettua la traduzione del template HTML in un template XML strutturato per la generazione di una scheda
    ''' </summary>
    ''' <param name="html">Template html da sostituire</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Translate(ByVal html As String, ByVal pathTosave As String, ByVal title As String, ByVal filename As String, ByVal _module As String) As String
        Dim rs As String
        ' Progress marker that is logged and returned on failure; for example, an exception from
        ' GetColumnInfoByModule returns "8".
        Dim current As String = "0"
        Try
            current = "1"
            If _module Is Nothing Then
                Return ""
            End If
            ' Same pattern as in GetCampiInseriti with a wider set of characters allowed after
            ' wtnStyle. Match offsets from this pattern drive all the LITERAL slicing below.
            Dim rg As New Regex("<*.SPAN[^>]*(?<=wtnStyle[A-z 0-9""""={}/.?'(),;§&!#+\-$%]*?)>(.*?)<*./SPAN*.>", RegexOptions.IgnoreCase)
            Dim mc As MatchCollection = rg.Matches(html)

            current = "2"

            current = "3"
            Dim currId, tags, tagHeight, rows, action, events, functions, filter, fixed, rete, inlingua, formatID, ambito, format, decimali, currencymark, Mask, valDefault, etichetta As String
            Dim TipoTable As String
            ' autoGenerate and enabledRp are filled from strings by implicit conversion, so a
            ' column value that is neither a Boolean word nor a number throws and ends the run
            ' with "10".
            Dim autoGenerate, enabledRp, enabled, obbligatorio As Boolean
            Dim xDoc As New XDocument
            xDoc.Declaration = New XDeclaration("1.0", "UTF-8", "yes")
            ' Root element; its id attribute is filename and titolo is title.
            Dim xRootElement As New XElement("SCHEDA")
            current = "4"
            xRootElement.SetAttributeValue("id", filename)
            xRootElement.SetAttributeValue("titolo", title)
            current = "5"
            ' Incremented once per match, whether the placeholder is emitted or skipped, so it
            ' reflects the match's position. The third placeholder with id 45 in file "forms\a"
            ' gets "txt_45_3_forms_a" after the backslash is replaced.
            Dim idcontrol As Integer = 1
            Dim controlElement As XElement
            Dim xSubelement As XElement
            Dim Linkelements As XElement
            ' Offset in html just past the last consumed match; the text between it and the next
            ' match becomes a LITERAL.
            Dim startCntr As Long = 0
            Dim NomeColonna As String
            Dim FoundRow() As DataRow
            Dim skipADD As Boolean = False
            Dim dtAttributiMatr As DataTable = New DataTable
            ' dtAttributiTab conterrà gli elementi della sezione TabelleTarget
            Dim dtAttributiTab As DataTable = New DataTable
            Dim dtColumn As DataTable = New DataTable
            Dim dtSpecialField As DataTable = New DataTable

            current = "6"
            ' The four metadata tables are fetched once before the loop; the special-field table
            ' is not filtered by module.
            dtAttributiMatr = ws.GetAttribMatrInfoByModule(_module)

            current = "7"
            dtAttributiTab = ws.GetAttribTabInfoByModule(_module)

            current = "8"
            dtColumn = ws.GetColumnInfoByModule(_module)

            current = "9"
            dtSpecialField = ws.getSpecialField()

            current = "10"
            If mc.Count > 0 Then
                For Each myMatch As Match In mc

                    ' Read before the inner Try, so an exception from getIdColonna skips the type
                    ' lookup and ends the run through the outer handler.
                    currId = getIdColonna(myMatch.Value)
                    Dim pfTAG As String

                    Try

                        ' The type attribute selects which table the id is looked up in: mat, tab
                        ' and act each have their own table, grd needs no lookup, and cal or any
                        ' other or missing value uses the column table. pfTAG is only ever
                        ' compared with "GRD" afterwards, so for every other type the emitted
                        ' control kind comes from the row's controllo column.
                        If retriveTagAttribute(myMatch.Value, "type").ToLower = "mat" Then
                            pfTAG = "CTRL_MATRICIALE"

                            Try
                                ' The filter is "ID=" plus the raw id, so a non-numeric id can
                                ' make Select throw; that case is treated as not found.
                                FoundRow = dtAttributiMatr.Select("ID=" & currId.ToString)
                            Catch ex As Exception
                                FoundRow = Nothing
                            End Try

                        ElseIf retriveTagAttribute(myMatch.Value, "type").ToLower = "tab" Then
                            pfTAG = "CTRL_TABELLA"

                            Try
                                FoundRow = dtAttributiTab.Select("ID=" & currId.ToString)
                            Catch ex As Exception
                                FoundRow = Nothing
                            End Try

                        ElseIf retriveTagAttribute(myMatch.Value, "type").ToLower = "act" Then
                            pfTAG = "CTRL_PULSANTE"

                            Try
                                FoundRow = dtSpecialField.Select("ID=" & currId.ToString)
                            Catch ex As Exception
                                FoundRow = Nothing
                            End Try

                        ElseIf retriveTagAttribute(myMatch.Value, "type").ToLower = "grd" Then ' quando trovo un campo griglia non inserisco nessun parametro, dove esistono griglie definite le gestisco
                            pfTAG = "GRD"
                            FoundRow = Nothing
                        ElseIf retriveTagAttribute(myMatch.Value, "type").ToLower = "cal" Then
                            pfTAG = "CALC"

                            ' Unlike the other branches this lookup has no inner Try; if it
                            ' throws, the outer Catch below retries the same column lookup with
                            ' pfTAG reset to "".
                            FoundRow = dtColumn.Select("ID=" & currId.ToString)

                        Else
                            pfTAG = ""

                            Try
                                FoundRow = dtColumn.Select("ID=" & currId.ToString & "")
                            Catch ex As Exception
                                FoundRow = Nothing
                            End Try


                        End If


                    Catch ex As Exception
                        pfTAG = ""

                        Try
                            FoundRow = dtColumn.Select("ID=" & currId.ToString & "")
                        Catch ex2 As Exception
                            FoundRow = Nothing
                        End Try

                    End Try

                    ' A grid placeholder is always emitted; any other placeholder is emitted only
                    ' when at least one row matched its id.
                    If pfTAG <> "GRD" Then
                        If FoundRow Is Nothing Then
                            skipADD = True
                        Else
                            If FoundRow.Length > 0 Then
                                skipADD = False
                            Else
                                skipADD = True
                            End If
                        End If
                    Else
                        skipADD = False
                    End If


                    ' A skipped placeholder still flushes the preceding literal and advances
                    ' startCntr, so the span's own markup disappears from the output.
                    If skipADD Then

                        ' Avoids empty LITERAL elements when a match starts the document or
                        ' directly follows the previous one.
                        If startCntr < myMatch.Index Then
                            Linkelements = New XElement("CONTROL")
                            xSubelement = New XElement("LITERAL")
                            xSubelement.SetAttributeValue("text", html.Substring(startCntr, myMatch.Index - startCntr))
                            Linkelements.Add(xSubelement)
                            xRootElement.Add(Linkelements)
                        End If
                        ' Moving past the whole match keeps the span markup out of every later
                        ' LITERAL.
                        startCntr = myMatch.Index + myMatch.Length
                        idcontrol += 1

                    Else

                        controlElement = New XElement("CONTROL")
                        If pfTAG <> "GRD" Then

                            ' Only the first row is used when several rows share the id.
                            tags = FoundRow(0).Item("singleline").ToString
                            rows = FoundRow(0).Item("numberline").ToString
                            tagHeight = FoundRow(0).Item("width").ToString
                            valDefault = FoundRow(0).Item("valdefault").ToString
                            etichetta = FoundRow(0).Item("ETICHETTA").ToString

                            ' Only the exact value "true", in any case, disables the control; an
                            ' absent or other value leaves it enabled. The need attribute works
                            ' the same way for obbligatorio.
                            If retriveTagAttribute(myMatch.Value, "readonly").ToLower = "true" Then
                                enabled = False
                            Else
                                enabled = True
                            End If

                            If retriveTagAttribute(myMatch.Value, "need").ToLower = "true" Then
                                obbligatorio = True
                            Else
                                obbligatorio = False
                            End If

                            ' Span attributes are copied as raw strings; a missing attribute
                            ' becomes "".
                            action = retriveTagAttribute(myMatch.Value, "action")
                            events = retriveTagAttribute(myMatch.Value, "events")
                            functions = retriveTagAttribute(myMatch.Value, "functions")
                            filter = retriveTagAttribute(myMatch.Value, "filter")
                            fixed = retriveTagAttribute(myMatch.Value, "fixed")
                            rete = retriveTagAttribute(myMatch.Value, "rete")

                            inlingua = retriveTagAttribute(myMatch.Value, "inlingua")
                            ambito = retriveTagAttribute(myMatch.Value, "ambito")

                            NomeColonna = FoundRow(0).Item("codice").ToString
                            autoGenerate = FoundRow(0).Item("autogeneratedrpitem").ToString
                            enabledRp = FoundRow(0).Item("enabledrpadd").ToString

                            format = FoundRow(0).Item("format").ToString
                            decimali = FoundRow(0).Item("DECIMALI").ToString
                            currencymark = FoundRow(0).Item("currencymark").ToString
                            formatID = FoundRow(0).Item("ORDINEDRP").ToString
                            Mask = FoundRow(0).Item("MASK").ToString

                            TipoTable = ""

                            ' gestione controlli / layout scheda xml custom
                            If startCntr < myMatch.Index Then

                                Linkelements = New XElement("CONTROL")
                                xSubelement = New XElement("LITERAL")
                                xSubelement.SetAttributeValue("text", html.Substring(startCntr, myMatch.Index - startCntr))
                                Linkelements.Add(xSubelement)
                                xRootElement.Add(Linkelements)
                            End If
                            ' Set before the Select Case so the slicing offset is correct for the
                            ' next match whatever control kind is produced.
                            startCntr = myMatch.Index + myMatch.Length

                            ' The control kind comes from the metadata row, not from the span. An
                            ' unrecognised value falls to Case Else, a TEXTBOX without the
                            ' maxlength and mask attributes.
                            Select Case FoundRow(0).Item("controllo").ToString.ToUpper
                                Case "TEXTBOX"

                                    Dim textControl As New XElement("TEXTBOX")
                                    ' Backslashes in filename are replaced so that a path-like
                                    ' name still yields a single token in the id.
                                    textControl.SetAttributeValue("id", ("txt_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    textControl.SetAttributeValue("textmode", tags)
                                    ' Square brackets are stripped from the column name; "[Cod]"
                                    ' becomes "Cod".
                                    textControl.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    ' A DBNull TABELLA value cannot be cast to String and ends the
                                    ' run with "10".
                                    textControl.SetAttributeValue("fieldtype", CType(FoundRow(0).Item("TABELLA"), String))
                                    textControl.SetAttributeValue("rows", rows)
                                    textControl.SetAttributeValue("width", tagHeight)
                                    ' A Boolean converted to String is written as "True" or
                                    ' "False".
                                    textControl.SetAttributeValue("enabled", CType(enabled, String))
                                    textControl.SetAttributeValue("obbligatorio", CType(obbligatorio, String))
                                    textControl.SetAttributeValue("format", format)
                                    textControl.SetAttributeValue("decimali", decimali)
                                    textControl.SetAttributeValue("valuta", currencymark)

                                    textControl.SetAttributeValue("valDefault", valDefault)
                                    textControl.SetAttributeValue("etichetta", FoundRow(0).Item("etichetta").ToString)
                                    textControl.SetAttributeValue("maxlength", FoundRow(0).Item("LUNGHEZZA").ToString) 'assegna la lunghezza della colonna

                                    textControl.SetAttributeValue("events", events)
                                    textControl.SetAttributeValue("functions", functions)
                                    textControl.SetAttributeValue("mask", Mask)
                                    textControl.SetAttributeValue("lingua", inlingua)
                                    textControl.SetAttributeValue("ambito", ambito)

                                    controlElement.Add(textControl)

                                Case "DROPDOWNLIST"
                                    Dim listcontrol As New XElement("DROPDOWNLIST")
                                    ' sqlbind carries the placeholder id itself.
                                    listcontrol.SetAttributeValue("id", ("drp_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    listcontrol.SetAttributeValue("sqlbind", currId.ToString)
                                    listcontrol.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    listcontrol.SetAttributeValue("fieldtype", CType(FoundRow(0).Item("TABELLA"), String))
                                    listcontrol.SetAttributeValue("enabled", CType(enabled, String))
                                    listcontrol.SetAttributeValue("width", tagHeight)
                                    listcontrol.SetAttributeValue("autogenerate", CType(autoGenerate, String))
                                    listcontrol.SetAttributeValue("enabledrp", CType(enabledRp, String))
                                    listcontrol.SetAttributeValue("obbligatorio", CType(obbligatorio, String))
                                    listcontrol.SetAttributeValue("ordine", formatID)
                                    listcontrol.SetAttributeValue("valDefault", valDefault)
                                    listcontrol.SetAttributeValue("etichetta", FoundRow(0).Item("etichetta").ToString)
                                    ' The dropdown's azione comes from the span's action
                                    ' attribute, while FILE, HTML and BUTTON read a separate
                                    ' azione attribute.
                                    listcontrol.SetAttributeValue("azione", action)
                                    listcontrol.SetAttributeValue("events", events)
                                    listcontrol.SetAttributeValue("functions", functions)
                                    listcontrol.SetAttributeValue("lingua", inlingua)
                                    listcontrol.SetAttributeValue("ambito", ambito)
                                    controlElement.Add(listcontrol)

                                Case "CHECKBOX"
                                    Dim checkControl As New XElement("CHECKBOX")
                                    checkControl.SetAttributeValue("id", ("chk_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    checkControl.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    checkControl.SetAttributeValue("fieldtype", CType(FoundRow(0).Item("TABELLA"), String))
                                    checkControl.SetAttributeValue("enabled", CType(enabled, String))
                                    checkControl.SetAttributeValue("obbligatorio", CType(obbligatorio, String))
                                    checkControl.SetAttributeValue("valDefault", valDefault)
                                    checkControl.SetAttributeValue("etichetta", FoundRow(0).Item("etichetta").ToString)
                                    checkControl.SetAttributeValue("events", events)
                                    checkControl.SetAttributeValue("functions", functions)
                                    checkControl.SetAttributeValue("lingua", inlingua)
                                    checkControl.SetAttributeValue("ambito", ambito)
                                    controlElement.Add(checkControl)

                                ' Matrix and table attributes carry filter, fixed and rete from
                                ' the span but no fieldtype.
                                Case "ATTRMAT"
                                    Dim AttributoMat As New XElement("ATTRMAT")
                                    AttributoMat.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    AttributoMat.SetAttributeValue("id", ("mat_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    AttributoMat.SetAttributeValue("enabled", CType(enabled, String))
                                    AttributoMat.SetAttributeValue("ordine", formatID)
                                    AttributoMat.SetAttributeValue("events", events)
                                    AttributoMat.SetAttributeValue("functions", functions)
                                    AttributoMat.SetAttributeValue("filter", filter)
                                    AttributoMat.SetAttributeValue("fixed", fixed)
                                    AttributoMat.SetAttributeValue("rete", rete)
                                    AttributoMat.SetAttributeValue("lingua", inlingua)

                                    controlElement.Add(AttributoMat)

                                Case "TABELLA"
                                    Dim AttributoTab As New XElement("TABELLA")
                                    AttributoTab.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    AttributoTab.SetAttributeValue("id", ("tab_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    AttributoTab.SetAttributeValue("enabled", CType(enabled, String))
                                    AttributoTab.SetAttributeValue("ordine", formatID)
                                    AttributoTab.SetAttributeValue("events", events)
                                    AttributoTab.SetAttributeValue("functions", functions)
                                    AttributoTab.SetAttributeValue("filter", filter)
                                    AttributoTab.SetAttributeValue("fixed", fixed)
                                    AttributoTab.SetAttributeValue("rete", rete)
                                    AttributoTab.SetAttributeValue("lingua", inlingua)

                                    controlElement.Add(AttributoTab)

                                ' FILE, HTML and BUTTON share the btn_ id prefix, so their ids
                                ' differ only in currId and idcontrol.
                                Case "FILE"
                                    Dim FILEHTML As New XElement("FILE")
                                    FILEHTML.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    FILEHTML.SetAttributeValue("id", ("btn_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    FILEHTML.SetAttributeValue("width", tagHeight)
                                    FILEHTML.SetAttributeValue("text", etichetta)
                                    FILEHTML.SetAttributeValue("enabled", CType(enabled, String))
                                    FILEHTML.SetAttributeValue("ordine", formatID)
                                    FILEHTML.SetAttributeValue("azione", retriveTagAttribute(myMatch.Value, "azione"))

                                    FILEHTML.SetAttributeValue("events", events)
                                    FILEHTML.SetAttributeValue("functions", functions)
                                    FILEHTML.SetAttributeValue("lingua", inlingua)
                                    FILEHTML.SetAttributeValue("ambito", ambito)
                                    controlElement.Add(FILEHTML)

                                Case "HTML"
                                    Dim HTMLtoAttach As New XElement("HTML")
                                    HTMLtoAttach.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    HTMLtoAttach.SetAttributeValue("id", ("btn_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    HTMLtoAttach.SetAttributeValue("width", tagHeight)
                                    HTMLtoAttach.SetAttributeValue("text", etichetta)
                                    HTMLtoAttach.SetAttributeValue("enabled", CType(enabled, String))
                                    HTMLtoAttach.SetAttributeValue("ordine", formatID)
                                    HTMLtoAttach.SetAttributeValue("azione", retriveTagAttribute(myMatch.Value, "azione"))

                                    HTMLtoAttach.SetAttributeValue("events", events)
                                    HTMLtoAttach.SetAttributeValue("functions", functions)
                                    HTMLtoAttach.SetAttributeValue("lingua", inlingua)
                                    HTMLtoAttach.SetAttributeValue("ambito", ambito)
                                    controlElement.Add(HTMLtoAttach)

                                Case "BUTTON"
                                    Dim OnlyButton As New XElement("BUTTON")
                                    OnlyButton.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    OnlyButton.SetAttributeValue("id", ("btn_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    OnlyButton.SetAttributeValue("width", tagHeight)
                                    OnlyButton.SetAttributeValue("text", etichetta)
                                    OnlyButton.SetAttributeValue("enabled", CType(enabled, String))
                                    OnlyButton.SetAttributeValue("ordine", formatID)
                                    OnlyButton.SetAttributeValue("azione", retriveTagAttribute(myMatch.Value, "azione"))

                                    OnlyButton.SetAttributeValue("events", events)
                                    OnlyButton.SetAttributeValue("functions", functions)
                                    OnlyButton.SetAttributeValue("lingua", inlingua)
                                    OnlyButton.SetAttributeValue("ambito", ambito)
                                    controlElement.Add(OnlyButton)

                                Case Else
                                    Dim defaultControl As New XElement("TEXTBOX")
                                    defaultControl.SetAttributeValue("id", ("txt_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename).Replace("\", "_"))
                                    defaultControl.SetAttributeValue("textmode", tags)
                                    defaultControl.SetAttributeValue("field", FoundRow(0).Item("fieldname").ToString.Replace("[", "").Replace("]", ""))
                                    defaultControl.SetAttributeValue("fieldtype", CType(FoundRow(0).Item("TABELLA"), String))
                                    defaultControl.SetAttributeValue("rows", rows)
                                    defaultControl.SetAttributeValue("width", tagHeight)
                                    defaultControl.SetAttributeValue("enabled", CType(enabled, String))
                                    defaultControl.SetAttributeValue("format", format)
                                    defaultControl.SetAttributeValue("decimali", decimali)
                                    defaultControl.SetAttributeValue("valuta", currencymark)
                                    defaultControl.SetAttributeValue("obbligatorio", CType(obbligatorio, String))
                                    defaultControl.SetAttributeValue("valDefault", valDefault)
                                    defaultControl.SetAttributeValue("etichetta", FoundRow(0).Item("etichetta").ToString)
                                    defaultControl.SetAttributeValue("events", events)
                                    defaultControl.SetAttributeValue("functions", functions)
                                    defaultControl.SetAttributeValue("lingua", inlingua)
                                    defaultControl.SetAttributeValue("ambito", ambito)
                                    controlElement.Add(defaultControl)
                            End Select

                        Else

                            ' Grid placeholder: no metadata row exists, so the attributes come
                            ' from the span and the TabGriglie row.
                            If startCntr < myMatch.Index Then
                                Linkelements = New XElement("CONTROL")
                                xSubelement = New XElement("LITERAL")
                                xSubelement.SetAttributeValue("text", html.Substring(startCntr, myMatch.Index - startCntr))
                                Linkelements.Add(xSubelement)
                                xRootElement.Add(Linkelements)
                            End If
                            startCntr = myMatch.Index + myMatch.Length

                            Dim newelement As New XElement("GRIGLIA")
                            ' Every grid gets the same id; the field attribute carries the
                            ' position-specific name.
                            newelement.SetAttributeValue("id", "myGrigliaScheda")
                            newelement.SetAttributeValue("field", "grd_" & currId.ToString & "_" & idcontrol.ToString & "_" & filename)
                            newelement.SetAttributeValue("fieldtype", "GRD")

                            ' Only the grid filter is HTML-decoded, so "&amp;" in the attribute
                            ' becomes "&"; the other branches pass filter through unchanged.
                            newelement.SetAttributeValue("filter", HttpUtility.HtmlDecode(retriveTagAttribute(myMatch.Value, "filter")))
                            newelement.SetAttributeValue("idgriglia", currId.ToString)

                            newelement.SetAttributeValue("events", retriveTagAttribute(myMatch.Value, "events"))
                            newelement.SetAttributeValue("functions", retriveTagAttribute(myMatch.Value, "functions"))

                            Dim idGriglia As Long = 0
                            ' A non-numeric id leaves idGriglia at 0, and the query then asks for
                            ' Id=0.
                            Long.TryParse(currId, idGriglia)
                            ' The query text is built from the Long, so only its digits are
                            ' concatenated.
                            Dim grdDT As DataTable = myutil.getDataTable(CommandType.Text, "SELECT * FROM TabGriglie WHERE Id=" & idGriglia.ToString, "dtGriglia", "HTMLtoTPL.vb r389", "General", "")

                            Dim grdReturn As String = ""

                            ' Rows(0) requires a matching TabGriglie row; with no row an exception
                            ' ends the run with "10".
                            newelement.SetAttributeValue("VisuaTab", grdDT.Rows(0).Item("MenuGriglia").ToString)
                            newelement.SetAttributeValue("VisuaSkd", grdDT.Rows(0).Item("TplScheda").ToString)
                            newelement.SetAttributeValue("Idg", grdDT.Rows(0).Item("Id").ToString)

                            controlElement.Add(newelement)
                        End If

                        xRootElement.Add(controlElement)
                        ' Advanced in both the grid and non-grid paths so that ids stay
                        ' position-based.
                        idcontrol += 1
                    End If
                Next

                ' Emits the text after the last match; nothing is added when the html ends with a
                ' placeholder.
                If html.Length > startCntr Then
                    Linkelements = New XElement("CONTROL")
                    xSubelement = New XElement("LITERAL")
                    xSubelement.SetAttributeValue("text", html.Substring(startCntr, html.Length - startCntr))
                    Linkelements.Add(xSubelement)
                    xRootElement.Add(Linkelements)
                End If

            Else
                ' With no placeholders the whole html becomes a single LITERAL.
                Linkelements = New XElement("CONTROL")
                xSubelement = New XElement("LITERAL")
                xSubelement.SetAttributeValue("text", html)
                Linkelements.Add(xSubelement)
                xRootElement.Add(Linkelements)
            End If

            ' Save errors are logged here and do not change the result, which is still set to
            ' "OK".
            Try
                xDoc.Add(xRootElement)
                Dim gTPL As New GestTemplate(GridSettings)
                ' Called on the same instance before SaveTemplate, which receives only the XML and
                ' a user id; keep this order.
                gTPL.CaricaStruttura(filename)

                If _varHttpContext Is Nothing Then
                    gTPL.SaveTemplate(xDoc.ToString, "")
                Else
                    ' If the session holds no UserId, ToString throws; the error is logged by the
                    ' Catch below.
                    gTPL.SaveTemplate(xDoc.ToString, _varHttpContext.Session("UserId").ToString)
                End If

            Catch err As Exception
                myutil.ScriviLog(General.MessageType.Errore, "HTMLtoTPL.Translate", err.Message.ToString, "HTMLtoTPL.vb R.442", "", "SaveTemplate", "")
            End Try
            dtAttributiMatr.Dispose()
            dtAttributiTab.Dispose()
            dtColumn.Dispose()
            dtSpecialField.Dispose()
            ws.Dispose()
            rs = "OK"
        Catch ex As Exception
            ' The marker is logged as well as returned, so the log entry shows which step failed.
            myutil.ScriviLog(General.MessageType.Errore, "HTMLtoTPL.Translate", ex.Message.ToString, "HTMLtoTPL.vb R.454", "", current.ToString, "")
            rs = current
        End Try
        Return rs
    End Function

    ''' <summary>
    ''' Builds one control element for a single column id from ws.getFieldDetailInfoMAttrib, using
    ''' its first row. The field name comes from CODICE and every kind carries idPadre. Ids are the
    ''' prefix plus idColonna only, so FILE and HTML reuse the chk_ prefix of CHECKBOX. An idColonna
    ''' that does not convert to Int32, or any web-service error, propagates to the caller. An
    ''' unrecognised controllo value gives a TEXTBOX with enabledrp and lingua but no maxlength,
    ''' mask, etichetta or valDefault.
    ''' </summary>
    Public Function getXMLElementByIDForMAttrib(ByVal idColonna As String, Optional ByVal readonlystatus As Boolean = False, Optional ByVal obbligatorio As Boolean = False) As System.Xml.Linq.XElement
        Dim dtDettCampo As DataTable
        Dim tag, rows, tagHeight As String
        Dim currNomeColonna As String
        Dim enabled As Boolean
        Dim newelement As Xml.Linq.XElement
        Dim FieldType As String = ""
        Dim autoGenerate, enabledRp As Boolean
        Dim formatID, format, currencymark As String
        Dim IdPadre As String

        Try
            ' The Catch only rethrows, so failures surface unchanged to the caller.
            dtDettCampo = ws.getFieldDetailInfoMAttrib(Convert.ToInt32(idColonna))
        Catch ex As Exception
            Throw
        End Try

        tag = dtDettCampo(0).Item("singleline").ToString
        rows = dtDettCampo(0).Item("numberline").ToString
        tagHeight = dtDettCampo(0).Item("width").ToString

        ' A readonlygsa of 1 disables the control whatever readonlystatus says. Otherwise the flag
        ' is inverted, so readonlystatus True with readonlygsa 0 gives enabled False.
        If dtDettCampo(0).Item("readonlygsa") = 1 Then
            enabled = False
        Else
            enabled = Not readonlystatus
        End If

        currNomeColonna = dtDettCampo(0).Item("codice").ToString
        ' These strings are converted to Boolean, so a value that is neither a Boolean word nor a
        ' number throws.
        autoGenerate = CType(dtDettCampo(0).Item("autogeneratedrpitem").ToString, Boolean)
        enabledRp = CType(dtDettCampo(0).Item("enabledrpadd").ToString, Boolean)
        format = dtDettCampo(0).Item("format").ToString
        currencymark = dtDettCampo(0).Item("currencymark").ToString
        formatID = dtDettCampo(0).Item("OrdineDRP").ToString
        IdPadre = dtDettCampo(0).Item("IdPadre").ToString
        FieldType = ""

        Dim caso As String = dtDettCampo(0).Item("controllo").ToString.ToUpper
        Select Case caso
            Case "TEXTBOX"
                newelement = New Xml.Linq.XElement("TEXTBOX")
                newelement.SetAttributeValue("id", "txt_" & idColonna.ToString())
                newelement.SetAttributeValue("textmode", tag)
                newelement.SetAttributeValue("field", dtDettCampo(0).Item("CODICE").ToString.Replace("[", "").Replace("]", ""))

                newelement.SetAttributeValue("fieldtype", CType(dtDettCampo(0).Item("TABELLA"), String))

                newelement.SetAttributeValue("rows", rows)
                newelement.SetAttributeValue("width", tagHeight)
                newelement.SetAttributeValue("enabled", CType(enabled, String))
                newelement.SetAttributeValue("obbligatorio", CType(obbligatorio, String))

                newelement.SetAttributeValue("format", format)
                newelement.SetAttributeValue("valuta", currencymark)
                newelement.SetAttributeValue("etichetta", dtDettCampo(0).Item("etichetta").ToString)
                newelement.SetAttributeValue("maxlength", dtDettCampo(0).Item("LUNGHEZZA").ToString)
                newelement.SetAttributeValue("idPadre", IdPadre)

                newelement.SetAttributeValue("mask", dtDettCampo(0).Item("mask").ToString)
                newelement.SetAttributeValue("lingua", dtDettCampo(0).Item("inlingua").ToString)
                newelement.SetAttributeValue("valDefault", dtDettCampo(0).Item("VALDEFAULT").ToString)


                Return newelement
            Case "DROPDOWNLIST"
                newelement = New Xml.Linq.XElement("DROPDOWNLIST")
                newelement.SetAttributeValue("id", "drp_" & idColonna.ToString())
                newelement.SetAttributeValue("sqlbind", idColonna.ToString)
                newelement.SetAttributeValue("field", dtDettCampo(0).Item("CODICE").ToString.Replace("[", "").Replace("]", ""))
                newelement.SetAttributeValue("fieldtype", CType(dtDettCampo(0).Item("TABELLA"), String))

                newelement.SetAttributeValue("enabled", CType(enabled, String))
                newelement.SetAttributeValue("width", tagHeight)
                newelement.SetAttributeValue("autogenerate", CType(autoGenerate, String))
                newelement.SetAttributeValue("enabledrp", CType(enabledRp, String))
                newelement.SetAttributeValue("obbligatorio", CType(obbligatorio, String))
                newelement.SetAttributeValue("ordine", formatID)

                newelement.SetAttributeValue("idPadre", IdPadre)
                newelement.SetAttributeValue("valDefault", dtDettCampo(0).Item("VALDEFAULT").ToString)

                Return newelement
            Case "CHECKBOX"
                newelement = New Xml.Linq.XElement("CHECKBOX")
                newelement.SetAttributeValue("id", "chk_" & idColonna.ToString)
                newelement.SetAttributeValue("field", dtDettCampo(0).Item("CODICE").ToString.Replace("[", "").Replace("]", ""))
                newelement.SetAttributeValue("fieldtype", CType(dtDettCampo(0).Item("TABELLA"), String))

                newelement.SetAttributeValue("enabled", CType(enabled, String))
                newelement.SetAttributeValue("obbligatorio", CType(obbligatorio, String))

                newelement.SetAttributeValue("idPadre", IdPadre)
                newelement.SetAttributeValue("valDefault", dtDettCampo(0).Item("VALDEFAULT").ToString)
                Return newelement
            Case "FILE"
                newelement = New Xml.Linq.XElement("FILE")
                newelement.SetAttributeValue("id", "chk_" & idColonna.ToString)

                newelement.SetAttributeValue("field", dtDettCampo(0).Item("CODICE").ToString.Replace("[", "").Replace("]", ""))
                newelement.SetAttributeValue("fieldtype", CType(dtDettCampo(0).Item("TABELLA"), String))

                newelement.SetAttributeValue("enabled", CType(enabled, String))
                newelement.SetAttributeValue("obbligatorio", CType(obbligatorio, String))

                newelement.SetAttributeValue("idPadre", IdPadre)
                newelement.SetAttributeValue("valDefault", dtDettCampo(0).Item("VALDEFAULT").ToString)
                Return newelement
            Case "HTML"
                newelement = New Xml.Linq.XElement("HTML")
                newelement.SetAttributeValue("id", "chk_" & idColonna.ToString)
                newelement.SetAttributeValue("field", dtDettCampo(0).Item("CODICE").ToString.Replace("[", "").Replace("]", ""))
                newelement.SetAttributeValue("fieldtype", CType(dtDettCampo(0).Item("TABELLA"), String))

                newelement.SetAttributeValue("enabled", CType(enabled, String))
                newelement.SetAttributeValue("obbligatorio", CType(obbligatorio, String))

                newelement.SetAttributeValue("idPadre", IdPadre)
                newelement.SetAttributeValue("valDefault", dtDettCampo(0).Item("VALDEFAULT").ToString)
                Return newelement
            Case Else
                newelement = New Xml.Linq.XElement("TEXTBOX")
                newelement.SetAttributeValue("id", "txt_" & idColonna.ToString())
                newelement.SetAttributeValue("textmode", tag)
                newelement.SetAttributeValue("field", dtDettCampo(0).Item("CODICE").ToString.Replace("[", "").Replace("]", ""))

                newelement.SetAttributeValue("fieldtype", CType(dtDettCampo(0).Item("TABELLA"), String))
                newelement.SetAttributeValue("rows", rows)
                newelement.SetAttributeValue("width", tagHeight)
                newelement.SetAttributeValue("enabled", CType(enabled, String))

                newelement.SetAttributeValue("valuta", currencymark)
                newelement.SetAttributeValue("format", format)
                newelement.SetAttributeValue("obbligatorio", CType(obbligatorio, String))

                newelement.SetAttributeValue("enabledrp", CType(enabledRp, String))
                newelement.SetAttributeValue("idPadre", IdPadre)

                newelement.SetAttributeValue("lingua", dtDettCampo(0).Item("inlingua").ToString)
                Return newelement
        End Select


    End Function

    ''' <summary>
    ''' Collects the id of every span whose class attribute is exactly wtnStyle, in document order
    ''' with duplicates kept. It parses the DOM instead of using the regex, so placeholders crossing
    ''' line breaks are found too. Spans without a class attribute are skipped because
    ''' GetAttributeValue returns the "" default, and a span without an id adds "0".
    ''' </summary>
    Public Function RetriveFieldInModule(ByVal html As String) As StringCollection
        Dim lista As New StringCollection
        Dim Idcolonna As String
        Dim doc As New HtmlAgilityPack.HtmlDocument
        doc.LoadHtml(html)
        Dim innerspan = From Span In doc.DocumentNode.Descendants("span") Where Span.GetAttributeValue("class", "") = "wtnStyle" Select Span
        For Each n In innerspan
            Try
                ' Attributes("id") is Nothing when the span has no id, so .Value throws and the
                ' Catch records "0".
                Idcolonna = n.Attributes("id").Value.ToString
            Catch ex As Exception
                Idcolonna = "0"
            End Try
            lista.Add(Idcolonna)
        Next
        Return lista
    End Function


#Region "Funzioni Utility"


    ''' <summary>
    ''' Reparses one regex match and returns the id of the first span whose class is exactly
    ''' wtnStyle, or "-1" when none exists. A match whose class is "wtnStyle other" passes the regex
    ''' but returns "-1" here. A span with no class attribute, or a matching span with no id, makes
    ''' this throw.
    ''' </summary>
    Private Function getIdColonna(ByVal htmlElement As String) As String
        Dim doc As New HtmlAgilityPack.HtmlDocument
        doc.LoadHtml(htmlElement)
        Dim innerspan = From Span In doc.DocumentNode.Descendants("span") Where Span.Attributes("class").Value = "wtnStyle" Select Span
        For Each n In innerspan
            Return n.Attributes("id").Value.ToString
        Next
        Return "-1"
    End Function

    ''' <summary>
    ''' Returns the named attribute of the first span with class exactly wtnStyle, or "" when the
    ''' attribute or the span is missing. The match text is reparsed on every call, so Translate
    ''' parses each match once per attribute it reads, and up to five times while testing the type
    ''' chain.
    ''' </summary>
    Private Function retriveTagAttribute(ByVal htmlElement As String, ByVal Attribute As String) As String
        Dim doc As New HtmlAgilityPack.HtmlDocument
        doc.LoadHtml(htmlElement)
        Dim innerspan = From Span In doc.DocumentNode.Descendants("span") Where Span.Attributes("class").Value = "wtnStyle" Select Span
        For Each n In innerspan
            ' Only the first qualifying span is examined; both branches return, so later spans in
            ' the same match are never read.
            If Not n.Attributes(Attribute) Is Nothing Then
                Return n.Attributes(Attribute).Value.ToString
            Else
                Return ""
            End If
        Next
        Return ""
    End Function

#End Region

End Class
