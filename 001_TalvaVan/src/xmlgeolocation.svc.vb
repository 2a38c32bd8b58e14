Imports Wcf_WsClasses.GeoServices
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Each request gets a new instance (PerCall), so the field initializers below run once per call.
''' MyUtil's connection settings, which several methods reassign, therefore stay within that one
''' request. ASP.NET compatibility mode is required so the service runs inside the ASP.NET pipeline.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class WcfGeoLocation
    Implements IWcfGeoLocation

    ''' <summary>
    ''' Value returned unchanged by getVersion.
    ''' </summary>
    Private _version As String = "1.0"
    Dim GridSettings As New General.ParamGriglie
    ''' <summary>
    ''' Starts on GridSettings.DataConn. The range and coordinate methods switch it to DataConnOBJ,
    ''' and the switch lasts for the rest of the same call.
    ''' </summary>
    Dim MyUtil As New General.General(GridSettings.DataConn, CType(GridSettings.dbTypeData, General.General.DataBaseType))
    Dim FuncXML As New General.XMLFunc
    Dim wcfLogin As New WcfLogin
    Dim wcfUtil As New Wcf_WsClasses.WcfUtility
    ''' <summary>
    ''' Built with the same GridSettings and MyUtil instances as this class, so it is handed
    ''' whatever connection MyUtil holds at the time.
    ''' </summary>
    Dim wsGeo As New Wcf_WsClasses.GeoServices(GridSettings, MyUtil)

    <WebInvoke(UriTemplate:="/getVersion", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getVersion() As String Implements IWcfGeoLocation.getVersion
        Return _version
    End Function


    <WebInvoke(UriTemplate:="/RetriveObjectLocalization", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function RetriveObjectLocalization(ByVal UserSID As String,
                                              ByVal TableObj As String,
                                              ByVal IdObject As String,
                                              ByVal Indirizzo As String) As String Implements IWcfGeoLocation.RetriveObjectLocalization
        ' An SID that resolves to no user yields Nothing instead of an error; every endpoint
        ' except GetMapXmlData and ListaConsolidata starts with this check.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then
            Return Nothing
        End If

        ' Delegates to the DataTable endpoint, which checks the SID again before querying.
        Dim dt As DataTable = RetriveObjectLocalizationDatatable(UserSID, TableObj, IdObject, Indirizzo)

        Dim lista As List(Of Hashtable) = wcfUtil.ConvertDataTableToHashTable(dt, True)
        Dim JSS As New System.Web.Script.Serialization.JavaScriptSerializer
        ' Raised to the maximum so large result sets are not rejected by the serializer's default
        ' length limit.
        JSS.MaxJsonLength = Integer.MaxValue

        Dim ris As String = JSS.Serialize(lista)
        Return ris
    End Function

    <WebInvoke(UriTemplate:="/RetriveObjectLocalizationDatatable", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function RetriveObjectLocalizationDatatable(ByVal UserSID As String,
                                                              ByVal TableObj As String,
                                                              ByVal IdObject As String,
                                                              ByVal Indirizzo As String) As DataTable Implements IWcfGeoLocation.RetriveObjectLocalizationDatatable
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then
            Return Nothing
        End If
        ' The lookup itself is done by GeoServices; this method only gates it on a valid session.
        Dim _ris As DataTable = wsGeo.RetriveObjectLocalization(TableObj, IdObject, Indirizzo)
        Return _ris
    End Function


    <WebInvoke(UriTemplate:="/GetResultsInRange", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetResultsInRange(ByVal UserSID As String,
                                      ByVal ambito As String,
                                      ByVal myLat As Double,
                                      ByVal myLng As Double,
                                      ByVal range As Integer) As Byte() Implements IWcfGeoLocation.GetResultsInRange
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then
            Return Nothing
        End If
        ' Switches MyUtil to the object database; GetResultsInRangeNoXml and GetCoordinate do the
        ' same before their own queries.
        MyUtil.ConnectionString = GridSettings.DataConnOBJ
        MyUtil.DataBase = GridSettings.dbTypeData
        ' Single quotes in ambito are doubled. Coordinates go through ToString with any comma
        ' turned into a dot so decimal-comma cultures still give valid point text, with longitude
        ' first. Example: myLat 45,5, myLng 9,2 gives 'POINT(9.2 45.5)'. The distance is divided
        ' by 1000 before comparison, so a distance of 2500 becomes 2.5 and is kept when range is
        ' 3.
        Dim sql As String = "SELECT CRM_CHIAVETAB, Tipo FROM OBJ_GEOAROUNDME WHERE Ambito = '" & Replace(ambito, "'", "''") & "' AND " &
                            "COORDINATE.STDistance(geography::STPointFromText('POINT(" & myLng.ToString.Replace(",", ".") & " " & myLat.ToString.Replace(",", ".") & ")', 4326))/1000<" & range.ToString
        Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, sql, "dtDati", "AroundMe.vb r23", "", "")
        Dim Xml As New XDocument
        Xml.Declaration = New XDeclaration("1.0", "UTF-8", "yes")
        Dim xChiavi As New XElement("CHIAVI")
        Dim Chiavi As String = ""
        ' Each key is quoted and followed by a comma: keys A and B give "'A','B',".
        For Each Row As DataRow In dt.Rows
            Chiavi &= "'" & Row("CRM_CHIAVETAB").ToString() & "',"

        Next
        ' Drops the trailing comma; with no rows the Elenco attribute stays empty.
        If Chiavi.Length > 0 Then Chiavi = Chiavi.Substring(0, Chiavi.Length - 1)
        ' VB XML axis syntax: sets (or creates) the Elenco attribute on the CHIAVI element.
        xChiavi.@Elenco = Chiavi.ToString
        Xml.Add(xChiavi)
        Return System.Text.Encoding.UTF8.GetBytes(FuncXML.XDocToXMLDoc(Xml).OuterXml)

    End Function

    <WebInvoke(UriTemplate:="/GetResultsInRangeNoXml", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetResultsInRangeNoXml(ByVal UserSID As String,
                                           ByVal ambito As String,
                                           ByVal myLat As Double,
                                           ByVal myLng As Double,
                                           ByVal range As Integer) As String Implements IWcfGeoLocation.GetResultsInRangeNoXml
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then
            ' "0|X" is the single sentinel for no session, no rows and failure, so callers that
            ' split on "|" always get two segments.
            Return "0|X"
        End If
        MyUtil.ConnectionString = GridSettings.DataConnOBJ
        MyUtil.DataBase = GridSettings.dbTypeData
        Dim sql As String = "SELECT CRM_CHIAVETAB, Tipo FROM OBJ_GEOAROUNDME WHERE Ambito = '" & Replace(ambito, "'", "''") & "' AND " &
                           "COORDINATE.STDistance(geography::STPointFromText('POINT(" & myLng.ToString.Replace(",", ".") & " " & myLat.ToString.Replace(",", ".") & ")', 4326))/1000<" & range.ToString
        Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, sql, "dtDati", "AroundMe.vb r23", "", "")
        Dim Chiavi As String = ""
        Dim Tipo As String = ""
        ' Keys and Tipo values are appended in the same row order, so positions match: rows
        ' (A,1),(B,2) end as "'A','B'|1,2".
        For Each Row As DataRow In dt.Rows
            Chiavi &= "'" & Row("CRM_CHIAVETAB").ToString() & "',"
            Tipo &= Row("Tipo").ToString & ","
        Next
        ' Empty result returns the sentinel before any trimming is attempted.
        If Chiavi.Length = 0 Then Return "0|X"
        Try
            Chiavi = Chiavi.Substring(0, Chiavi.Length - 1)
            Tipo = Tipo.Substring(0, Tipo.Length - 1)
            Return Chiavi & "|" & Tipo
        Catch ex As Exception
            Return "0|X"
        End Try

    End Function

    <WebInvoke(UriTemplate:="/GetCoordinate", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetCoordinate(ByVal UserSID As String, ByVal ambito As String,
                                       ByVal Chiave As String, Type As String) As DataTable Implements IWcfGeoLocation.GetCoordinate
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then
            Return Nothing
        End If
        MyUtil.ConnectionString = GridSettings.DataConnOBJ
        MyUtil.DataBase = GridSettings.dbTypeData
        ' Every value is quote-escaped. Lat and Lon are read from the Coordinate column's
        ' properties, one row per matching ambito, key and type.
        Dim sql As String = "SELECT Coordinate.Lat AS Lat, Coordinate.Long AS Lon FROM OBJ_GEOAROUNDME" &
        " WHERE AMBITO = '" & Replace(ambito, "'", "''") & "' AND CRM_CHIAVETAB = '" & Replace(Chiave, "'", "''") & "' AND Tipo = '" & Replace(Type, "'", "''") & "'"

        Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, sql, "dtCoord", "AroundMe.vb r76", "", "")
        Return dt
    End Function

    <WebInvoke(UriTemplate:="/GetMapXmlData", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetMapXmlData(ByVal UserSID As String,
                                  ByVal Ambito As String,
                                  ByVal IdSearches() As String,
                                  ByVal Filtro As String,
                                  ByVal Lat As Double,
                                  ByVal Lng As Double,
                                  ByVal Range As Integer) As String Implements IWcfGeoLocation.GetMapXmlData
        ' Works on the main connection, not DataConnOBJ, until GetResultsInRangeNoXml switches it.
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData
        Dim XMLFilter As String = ""
        Dim DelIDdataSet As New DataSet
        Dim Ricerca As New DataSet
        Dim _XMLResp As String
        Dim dtGoog As DataTable
        Dim GeoFiltrato As Boolean = False
        Dim ZoomMap As String = "1"
        Dim SQLRic As String = ""
        Dim dr As DataRow
        Dim SqlWhere As String = ""
        Dim dtResults As DataTable
        Dim MarkerList = New String() {}
        Dim MarkerListDist = New String() {}

        Dim tab = wcfUtil.GetTabPrincipale(UserSID, Ambito, "", False)

        ' Configuration row for the ambito; if no row matches, Rows(0) throws.
        Dim dtAmbito As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI WHERE CodiceAmbito = '" & Replace(Ambito, "'", "''") & "'", "dtAmbito", "xmlgeolocation.aspx.vb r53", "WcfGeo", "")
        Dim Fields As String = ""
        Dim Field1 As String = ""
        Dim Field2 As String = ""
        ' The config value is pipe-separated and only its second segment, a field list, is used.
        ' Example: "a|[F1],[F2]" gives "[F1],[F2]".
        If Not IsDBNull(dtAmbito.Rows(0)("ConfGeoloc1")) AndAlso Not String.IsNullOrEmpty(dtAmbito.Rows(0)("ConfGeoloc1")) Then
            Field1 = dtAmbito.Rows(0)("ConfGeoloc1").ToString.Split("|")(1)
        End If
        If Not IsDBNull(dtAmbito.Rows(0)("ConfGeoloc2")) AndAlso Not String.IsNullOrEmpty(dtAmbito.Rows(0)("ConfGeoloc2")) Then
            Field2 = dtAmbito.Rows(0)("ConfGeoloc2").ToString.Split("|")(1)
        End If
        'Costruisco Field1
        Dim FieldsToParse As String = Field1 & "," & Field2
        ' Trimming commas covers an empty Field1 or Field2: "" & "," & "[C]" becomes "[C]".
        FieldsToParse = FieldsToParse.Trim(",")
        Dim Ele = FieldsToParse.Split(",")
        For Each Campo In Ele
            ' Brackets are stripped so plain column names reach GetDatiByFields: "[F1],[F2]"
            ' becomes "F1,F2".
            Fields &= Campo.Replace("[", "").Replace("]", "") & ","
        Next
        Fields = Fields.Trim(",")

        ' First pass: only searches with TypeRic 1 add their stored filter text to SqlWhere, with
        ' quotes doubled. Filtro is prefixed to each of them only when longer than five
        ' characters.
        If IdSearches.Length > 0 Then
            'Carico dataset con i filtri richiesti
            For c As Integer = 0 To IdSearches.Length - 1
                'Carico dati ricerca selezionata
                SQLRic = "SELECT * FROM CRM_LISTERICERCHE WHERE Id=" & CLng(Val(IdSearches(c)))
                Ricerca = MyUtil.getDataSet(CommandType.Text, SQLRic, "Ricerca", "RecuperaRicerca.aspx.vb R.116", "WcfGeo", "")
                If Ricerca.Tables.Item("Ricerca")(0).Item("TypeRic") = 1 Then
                    If Filtro.Length > 5 Then
                        SqlWhere &= Filtro & " " & Ricerca.Tables.Item("Ricerca").Rows(0).Item("Filtro").ToString.Replace("'", "''") & " "
                    Else
                        SqlWhere &= Ricerca.Tables.Item("Ricerca").Rows(0).Item("Filtro").ToString.Replace("'", "''") & " "
                    End If
                End If
            Next
        End If

        ' Loads the rows, restricted to the configured fields, with the accumulated TypeRic 1
        ' filters applied in the query.
        dtResults = wcfUtil.GetDatiByFields(UserSID, Ambito, Fields.Split(",").ToList, SqlWhere, 0, 0, "", False, "", False, True)

        ' Second pass, after the query: each TypeRic 0 search narrows dtResults through
        ' ListaConsolidata, and a Nothing result leaves the table as it was.
        For c As Integer = 0 To IdSearches.Length - 1
            'Carico dati ricerca selezionata
            SQLRic = "SELECT * FROM CRM_LISTERICERCHE WHERE Id=" & CLng(Val(IdSearches(c)))
            Ricerca = MyUtil.getDataSet(CommandType.Text, SQLRic, "Ricerca", "RecuperaRicerca.aspx.vb R.116", "WcfGEO", "")
            If Ricerca.Tables.Item("Ricerca")(0).Item("TypeRic") = 0 Then
                Dim dtLista As DataTable = ListaConsolidata(dtResults, IdSearches(c))
                If dtLista IsNot Nothing Then dtResults = dtLista
            End If
        Next
        'FILTRO I DATI SOLO SE RECEPISCO LA RIC NEL RANGE DI GEOLOCALIZZAZIONE
        If Lat <> 0 AndAlso Lng <> 0 Then

            '''''''BEGIN FILTRO GEO LOCALIZZATO
            GeoFiltrato = True
            Dim dr1() As DataRow

            ' Also leaves MyUtil on DataConnOBJ for the remaining queries of this call.
            _XMLResp = GetResultsInRangeNoXml(UserSID, Ambito, Lat, Lng, Range)

            ' The quoted key list is used directly as a DataTable.Select IN list; with the
            ' sentinel the clause becomes IN (0).
            dr1 = dtResults.Select("CRM_CHIAVETAB IN (" & _XMLResp.Split("|")(0) & ")")

            ' MarkerListDist receives the second segment, i.e. the Tipo values, aligned by
            ' position with MarkerList.
            MarkerList = _XMLResp.Split("|")(0).Split(",")
            MarkerListDist = _XMLResp.Split("|")(1).Split(",")
            ' The copy's columns are added by name only, so they take the default String type.
            ' ImportRow then brings over only the rows that passed the range filter.
            Dim dt As New DataTable
            For Each Column As DataColumn In dtResults.Columns
                dt.Columns.Add(Column.ColumnName)
            Next
            For Each rowS As DataRow In dr1
                dt.ImportRow(rowS)
            Next
            dtResults = dt.Copy
        End If
        If dtResults IsNot Nothing AndAlso dtResults.Rows.Count > 0 Then

            ' Header is written by hand, and each marker is appended as one line of text.
            XMLFilter = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>" & vbCrLf
            XMLFilter &= "<markers>" & vbCrLf

            Dim MrkCnt As Integer = 0
            Dim Distance As Double = 800
            For Each dr In dtResults.Rows
                Dim CrmChiaveTab As String = dr("CRM_CHIAVETAB")
                'Recupero RagioneSociale
                Dim RagioneSociale As String = ""
                ' Each Field2 value is followed by "<br>". HtmlEncode at output turns that markup
                ' into entities so it fits in the attribute.
                For Each Field As String In Field2.Split(",")
                    RagioneSociale += dr(Field.Replace("[", "").Replace("]", "")) + "<br>"
                Next

                'Eseguo ricerca geolocalizzata e definisco formato di ritorno valori
                Dim Name As String
                Dim NameCodice As String = ""
                Dim Codice As String = ""
                Dim pp = MarkerList.ToList.IndexOf("'" + dr("CRM_CHIAVETAB") + "'")
                Name = ""
                With dr
                    ' Name is the Field1 values joined by spaces, with DBNull values skipped and
                    ' the ends trimmed.
                    For Each Field As String In Field1.Split(",")
                        Dim FieldName As String = Field.Replace("[", "").Replace("]", "")
                        Name += IIf(Not IsDBNull(.Item(FieldName)), .Item(FieldName) + " ", "")
                    Next
                    Name = Name.Trim
                End With
                ' Geocodes with Ambito as the table, the key and Name as the address. Rows with no
                ' location produce no marker.
                dtGoog = wsGeo.RetriveObjectLocalization(Ambito, CrmChiaveTab, Name)
                If dtGoog.Rows.Count > 0 Then
                    ' ragionesociale and name are HTML-encoded; codice is written as is. Latitude
                    ' and longitude get commas turned into dots, and scala is always "1".
                    XMLFilter &= vbTab & "<marker ragionesociale=" & ControlChars.Quote & System.Web.HttpUtility.HtmlEncode(RagioneSociale) & ControlChars.Quote & " name=" & ControlChars.Quote & System.Web.HttpUtility.HtmlEncode(Name) & ControlChars.Quote & " codice=" & ControlChars.Quote & CrmChiaveTab & ControlChars.Quote & " scala=" & ControlChars.Quote & ZoomMap.ToString.Replace(",", ".") & ControlChars.Quote & "  lat=" & ControlChars.Quote & dtGoog.Rows(0)("Latitudine").ToString.Replace(",", ".") & ControlChars.Quote & " lng=" & ControlChars.Quote & dtGoog.Rows(0)("Longitudine").ToString.Replace(",", ".") & ControlChars.Quote & " />" & vbCrLf
                End If
                MrkCnt += 1

            Next

            XMLFilter &= "</markers>"

        Else
            ' No rows yields a markers element with no children rather than an empty string.
            XMLFilter = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>" & vbCrLf
            XMLFilter &= "<markers>" & vbCrLf

            XMLFilter &= "</markers>"

        End If

        Return XMLFilter

    End Function

    ''' <summary>
    ''' Narrows dt to the keys listed in a saved search file. It returns the distinct joined rows,
    ''' or the file's own table when that table is empty, or a copy of dt when dt is empty. It
    ''' returns Nothing when the search id is unknown.
    ''' </summary>
    Public Function ListaConsolidata(ByVal dt As DataTable, ByVal IdLista As String) As DataTable
        Dim dsLista As New DataSet
        Dim DsRic As New DataSet
        Dim DtCust As New DataSet
        ' Works on a copy so the caller's table is not altered.
        DtCust.Tables.Add(dt.Copy())
        Dim dtMerge As New DataTable
        Dim CampoChiave As String
        ' Commas are removed before parsing: "1,234" becomes 1234.
        Dim Sql As String = "SELECT * FROM CRM_LISTERICERCHE WHERE Id=" & CLng(Val(Replace(IdLista, ",", "")))
        dsLista = MyUtil.getDataSet(CommandType.Text, Sql, "Lista", "Griglia.ascx.vb R.913", "WcfGeo", "")

        If dsLista IsNot Nothing AndAlso dsLista.Tables("Lista").Rows.Count > 0 Then

            ' XMLFile names a file under GUIRicPath, whose first table holds the keys to keep.
            Dim FileXML As String = dsLista.Tables("Lista").Rows(0)("XMLFile")
            Dim VisuaSKD As String = dsLista.Tables("Lista").Rows(0)("VisuaSKD")
            'Carico filtri Ricerca Custom
            DsRic.ReadXml(GridSettings.GUIRicPath & FileXML, XmlReadMode.Auto)

            'Selezione ricerca -> recupero query dv
            'Leggo CampiChiave del modulo Estesa
            Sql = "SELECT CampiChiave FROM CRM_DEF_TABELLE_MODULI WHERE OrderGruppiModulo LIKE '%" & VisuaSKD & ",0%' AND IsEstesa=1"
            ' Finds the key column name for the module whose OrderGruppiModulo contains VisuaSKD
            ' followed by ",0" and which is marked IsEstesa.
            CampoChiave = MyUtil.QueryScalar(CommandType.Text, Sql, "Griglia.ascx.vb R.930", "WcfGeo", "")

            If DtCust.Tables(0).Rows.Count > 0 Then
                If DsRic.Tables(0).Rows.Count > 0 Then
                    Dim dtQuery As EnumerableRowCollection(Of DataRow) = DsRic.Tables(0).AsEnumerable()
                    Dim dtCustom As EnumerableRowCollection(Of DataRow) = DtCust.Tables(0).AsEnumerable()

                    ' Matches the first column of each file row against the CampoChiave column of
                    ' the data rows, keeping only the data rows.
                    Dim dtFinal = From t1 In dtQuery Join t2 In dtCustom On t1(0) Equals t2(CampoChiave) Select t2


                    ' Distinct compares DataRow references, so a data row matched by several file
                    ' rows appears once. If nothing matches, CopyToDataTable throws on the empty
                    ' sequence.
                    Return dtFinal.Distinct.CopyToDataTable()
                Else
                    Return DsRic.Tables(0).Copy()
                End If
            Else
                Return DtCust.Tables(0).Copy()
            End If

        End If

        Return Nothing

    End Function

End Class
