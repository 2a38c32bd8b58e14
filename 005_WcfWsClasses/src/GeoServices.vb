Imports General
Imports System.Xml

Public Class GeoServices


  Private GridSettings As General.ParamGriglie
  Private MyUtil As General.General
  Public Sub New()
    GridSettings = New General.ParamGriglie()
    MyUtil = New General.General(GridSettings)
    MyUtil.ConnectionString = GridSettings.DataConn
    MyUtil.DataBase = GridSettings.dbTypeData
  End Sub

  ''' <summary>
  ''' Uses the given settings object and helper as supplied, without setting the helper's connection
  ''' string or database type.
  ''' </summary>
  Public Sub New(ByVal grdstt As General.ParamGriglie, ByVal util As General.General)
    GridSettings = grdstt
    MyUtil = util
  End Sub


  ''' <summary>
  ''' Cerca nella tabella locale Obj_GeoMap le coordinate dell'oggetto; se non le trova, le richiede al servizio di geocodifica
  ''' tramite l'indirizzo, le salva in Obj_GeoMap e restituisce le righe trovate.
  ''' </summary>
  ''' <param name="TableObj">Tabella dell'oggetto</param>
  ''' <param name="IdObject">Id dell'oggetto</param>
  ''' <param name="Indirizzo">Indirizzo da geocodificare</param>
  ''' <returns></returns>
  Public Function RetriveObjectLocalization(ByVal TableObj As String,
                                            ByVal IdObject As String,
                                            ByVal Indirizzo As String) As DataTable


    ' Obj_GeoMap is read and written through a separate helper opened on the object connection
    ' (DataConnOBJ), not through MyUtil's main data connection.
    Dim UltilsLocal = New General.General(GridSettings.DataConnOBJ, CType(GridSettings.dbTypeData, General.General.DataBaseType))

    Dim Lat As String
    Dim Lng As String

    'controllo se già lho messo
    Dim DtGeo = UltilsLocal.getDataTable(CommandType.Text, "SELECT Obj_GeoMap.* FROM Obj_GeoMap WHERE (IdObject = '" + Replace(IdObject.ToString, "'", "''") + "') AND (TableObject = '" + Replace(TableObj, "'", "''") + "')", "dtGeo", "GeoServices.vb r40", "WCFClasses", "")
    ' Any row already stored is returned at once, so the geocoding service is called only for
    ' objects not yet placed.
    If DtGeo.Rows.Count > 0 Then Return DtGeo


    'altrimenti vedo di fare la chiamata
    If String.IsNullOrEmpty(Indirizzo) Then
      Indirizzo = "Milano"
    End If

    Dim xDoc As New System.Xml.Linq.XDocument
    ' The address is URL-escaped before it goes into the Google geocoding query; the API key comes
    ' from a custom property, with the literal as fallback.
    xDoc = Xml.Linq.XDocument.Load("https://maps.googleapis.com/maps/api/geocode/xml?key=" + GridSettings.GetCustomProperty("KeyGoogleMaps", "YOUR_GOOGLE_MAPS_API_KEY") + "&address=" + Uri.EscapeDataString(Indirizzo) + "&sensor=false")

    ' Gathers the lat/lng text of every location under result/geometry; only the first match is
    ' used below.
    Dim los = From xe1 As XElement In xDoc.Elements("GeocodeResponse").Elements("result").Elements("geometry").Descendants("location")
              Select New With {.latitudine = xe1.Elements("lat").Value, .longitudine = xe1.Elements("lng").Value}

    ' With no location in the response nothing is inserted, and the final query returns the same
    ' empty table.
    If los.ToList.Count > 0 Then

      Lat = los.ToList(0).latitudine
      Lng = los.ToList(0).longitudine

      Dim lof = From xe1 As XElement In xDoc.Elements("GeocodeResponse").Descendants("result")
                Select New With {.full = xe1.Elements("formatted_address").Value}

      ' When the first result has a formatted address it replaces the input address and is saved
      ' in Extra1; otherwise the input address is saved.
      If lof.ToList.Count > 0 Then

        Indirizzo = lof.ToList(0).full
      End If

      ' Latitude and longitude go in as numeric SQL literals taken verbatim from the XML text;
      ' only the text columns are quoted.
      Dim sSQL As String = "INSERT INTO Obj_GeoMap
                         (IdObject, TableObject, Latitudine, Longitudine, Extra1, Extra2, Extra3, Extra4)
                        VALUES('" + Replace(IdObject.ToString, "'", "''") + "','" + Replace(TableObj.ToString, "'", "''") + "', " + Lat + "," + Lng + ",'" + Indirizzo.Replace("'", "''") + "', '', '', '')"

      UltilsLocal.ExecuteSQLCommand(sSQL, "GeoServices.vb r55", "", CommandType.Text, "")
    End If

    ' Reads back from the table, so the caller gets the row as the database stored it.
    DtGeo = UltilsLocal.getDataTable(CommandType.Text, "SELECT Obj_GeoMap.* FROM Obj_GeoMap WHERE (IdObject = '" + Replace(IdObject.ToString, "'", "''") + "') AND (TableObject = '" + Replace(TableObj, "'", "''") + "')", "dtGeo", "GeoServices.vb r40", "WCFClasses", "")

    Return DtGeo

  End Function


End Class
