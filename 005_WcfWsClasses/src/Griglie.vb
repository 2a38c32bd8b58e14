Imports General
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization


Public Class Griglie


  Private GridSettings As General.ParamGriglie
  Private MyUtil As General.General


  Public Sub New()
    GridSettings = New General.ParamGriglie
    MyUtil = New General.General(GridSettings)
    MyUtil.ConnectionString = GridSettings.DataConn
    MyUtil.DataBase = GridSettings.dbTypeData
  End Sub

  Public Sub New(ByVal grdstt As General.ParamGriglie, ByVal util As General.General)
    GridSettings = grdstt
    MyUtil = util
  End Sub

  Public Function GetAclById(ByVal IdAcl As Integer) As DataTable
    Dim dt As New DataTable
    Try
      ' The helper is re-pointed at the main data connection on each call, since the one passed to
      ' the second constructor may be configured otherwise.
      MyUtil.ConnectionString = GridSettings.DataConn
      MyUtil.DataBase = GridSettings.dbTypeData
      ' Errors return Nothing; a missing id returns an empty table, which GetDefaultAcl treats the
      ' same way.
      dt = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM TabGriglieACL WHERE (id = " + IdAcl.ToString + ")", "dtUser", "Griglie.vb r13", "WsSoapDranoBex", "")
      dt.TableName = "DettGriglia"
      Return dt
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Resolves the ACL id for a user: finds the "myGriglia" grid for menu Ambito, takes the user's
  ''' saved default if its ACL row still exists, otherwise the grid's standard ACL, and returns 0
  ''' when nothing is found.
  ''' </summary>
  Public Function GetDefaultAcl(ByVal UserId As Integer, ByVal Ambito As String, Optional ByVal CartellaFile As String = "") As Integer
    MyUtil.ConnectionString = GridSettings.DataConn
    MyUtil.DataBase = GridSettings.dbTypeData
    Dim dsGriglia As DataSet = getDatiGrigliaByCodAndMenu("myGriglia", Ambito)

    ' A failed query or no grid for this menu gives 0 without looking at users.
    If dsGriglia Is Nothing OrElse dsGriglia.Tables("Griglia").Rows.Count = 0 Then Return 0

    Dim idAcl As Integer = getUserDefaultAcl(dsGriglia.Tables("Griglia").Rows(0)("id"), UserId, CartellaFile)
    Dim dtAcl As DataTable


    ' A 0 from getUserDefaultAcl covers both "no saved default" and a query error, and both lead
    ' to the standard ACL.
    If idAcl = 0 OrElse IsDBNull(idAcl) Then
      'Recupero il default
      dtAcl = getGrigliaACL(dsGriglia.Tables("Griglia").Rows(0)("id"), CartellaFile)
      If dtAcl IsNot Nothing AndAlso dtAcl.Rows.Count > 0 Then idAcl = dtAcl.Rows(0)("id") Else idAcl = 0
    Else
      'Verifico se la categoria è abilitata
      dtAcl = GetAclById(idAcl)

      If dtAcl Is Nothing OrElse dtAcl.Rows.Count = 0 Then
        dtAcl = getGrigliaACL(dsGriglia.Tables("Griglia").Rows(0)("id"), CartellaFile)
        If dtAcl IsNot Nothing AndAlso dtAcl.Rows.Count > 0 Then idAcl = dtAcl.Rows(0)("id") Else idAcl = 0
      End If
    End If

    Return idAcl

  End Function

  Public Function getUserDefaultAcl(ByVal IdGriglia As Integer, ByVal IdUtente As Integer, ByVal Cartella As String) As Integer
    MyUtil.ConnectionString = GridSettings.DataConn
    MyUtil.DataBase = GridSettings.dbTypeData
    Try
      ' The scalar is assigned to an Integer, so any exception from the query or the conversion
      ' ends in the Catch and returns 0.
      Dim idAcl As Integer = MyUtil.QueryScalar(CommandType.Text, "SELECT IdAcl FROM TabGriglieUtentiDefault WHERE IdGriglia='" + IdGriglia.ToString + "' AND IdUtente='" + IdUtente.ToString + "' AND Categoria='" + Replace(Cartella, "'", "''") + "'", "Griglie.vb r69", "", "")
      Return idAcl
    Catch ex As Exception
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Individua e ritorna l'ACL di default per la griglia; è selezionato un unico Record che individua l'ACL ed è restituito in una DataTable
  ''' In caso di errore è restituito Nothing
  ''' </summary>
  ''' <param name="IdGriglia"></param>
  ''' <param name="Cartella"></param>
  ''' <returns></returns>
  Public Function getGrigliaACL(ByVal IdGriglia As Integer, ByVal Cartella As String) As DataTable
    ' Uses MyUtil with whatever connection it currently has; GetDefaultAcl sets it before calling.
    Try
      ' Matches standard ACLs open to everyone (utenti containing |ALLDOM|) either for this folder
      ' or with an empty category; ORDER BY CATEGORIA DESC sorts the folder-specific row before
      ' the generic one, and TOP (1) keeps it. E.g. Cartella 'Vendite' with rows 'Vendite' and ''
      ' returns the 'Vendite' row.
      Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT TOP (1) * FROM TabGriglieACL WHERE ((idGriglia =  " + IdGriglia.ToString + ") AND (utenti LIKE '%|ALLDOM|%') AND (Categoria='" + Replace(Cartella, "'", "''") + "') AND (Standard = 1)) OR ((idGriglia = " + IdGriglia.ToString + ") AND (utenti LIKE '%|ALLDOM|%') AND (Categoria='') AND (Standard = 1)) ORDER BY CATEGORIA DESC", "ds1", "Griglie.vb r82", "", "")
      dt.TableName = "TabGriglieACL"
      Return dt
    Catch ex As Exception
      Return Nothing
    End Try
  End Function


  ''' <summary>
  ''' Legge i dati della griglia passando l'idacl
  ''' </summary>
  ''' <returns></returns>
  Public Function GetColonneGriglia(ByVal IdAcl As Integer) As DataTable
    Dim dt As New DataTable
    Try
      MyUtil.ConnectionString = GridSettings.DataConn
      MyUtil.DataBase = GridSettings.dbTypeData
      ' Returns the ACL's columns in ordine, leaving out any whose campodb equals 'v' + TABELLA +
      ' '.' + CODICE of a deactivated CRM attribute; fieldName is '' when speciale is 1 or NULL,
      ' otherwise the bracketed campodb, e.g. campodb Nome with speciale 0 gives [Nome].
      dt = MyUtil.getDataTable(CommandType.Text, "SELECT COL.campodb, COL.campodbgroup, COL.display, COL.editable, COL.filtro, COL.id, COL.idACL, COL.ordinamento, COL.ordine, COL.testoheader, COL.tipovisua, COL.formato, COL.visible, Descrizione, COL.widthcol, CASE WHEN COALESCE(speciale,1) = 1 THEN '' ELSE '[' + COL.campodb + ']' END AS fieldName FROM TabGriglieColonne AS COL LEFT OUTER JOIN TabGriglieTipoVisua ON COL.tipovisua = TabGriglieTipoVisua.Codice WHERE (COL.idACL = '" + IdAcl.ToString + "') and COL.campodb not in (select 'v' + TABELLA + '.' + CODICE from CRM_ATTRIBUTI where ATTIVATO=0) ORDER BY COL.ordine", "dtUser", "Griglie.vb r13", "WsSoapDranoBex", "")
      dt.TableName = "DettGriglia"
      Return dt
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Function getDatiGrigliaByCodAndMenu(ByVal Cod As String, ByVal MenuGriglia As String) As DataSet
    Dim dt As New DataTable
    Dim ds As New DataSet
    Try
      MyUtil.ConnectionString = GridSettings.DataConn
      MyUtil.DataBase = GridSettings.dbTypeData
      ' Quotes are doubled in both filters; the result is wrapped in a DataSet under the table
      ' name "Griglia", which GetDefaultAcl looks up by that name.
      dt = MyUtil.getDataTable(CommandType.Text, "SELECT IdgContatti, NomePdf, altezza, cod, colchiave, colrequired, colstandard, id, larghezza, menugriglia, numrecord, paginatura, raggruppamento, skin, sqlgriglia, sqltpl, strconn, testogriglia, tipoDb, tipoconn, tpledit, tplscheda FROM TabGriglie WHERE (cod = '" + Replace(Cod, "'", "''") + "') AND (menugriglia = '" + Replace(MenuGriglia, "'", "''") + "')", "dtGriglie", "Griglie.vb r28", "WsSoapDranoBex", "")

      dt.TableName = "Griglia"
      ds.Tables.Add(dt)
      Return ds
    Catch ex As Exception
      Return Nothing
    End Try

  End Function

End Class
