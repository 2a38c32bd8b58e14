Imports Microsoft.AspNet.SignalR.Client
Imports System.Web.SessionState
Imports System.Net.Mail
Imports System.Runtime.Caching
Imports MongoDrake.MongoConnector
Imports Wcf_WsClasses.wsLogin
Imports Wcf_WsClasses.wsDomini
Imports Wcf_WsClasses.wsAttributi
Imports Wcf_WsClasses.wsGriglie
Imports Wcf_WsClasses.wsGetWData
Imports Microsoft.Reporting.WebForms
Imports General
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class WcfUtility
    Implements IDisposable

#Region "Funzioni private"

#Region "GetData"

    ''' <summary>
    ''' Copies the first row of dtUtente into a new Utente and returns Nothing when the table is
    ''' Nothing or has no rows. Any extra rows are ignored. Most columns go through ToString, so a
    ''' DBNull there becomes an empty string. Reading a column name the table lacks raises an
    ''' exception out of this method, except for USER_FOTO below.
    ''' </summary>
    Public Function SetValuesUser(ByVal dtUtente As DataTable) As Utente
        If Not dtUtente Is Nothing AndAlso dtUtente.Rows.Count > 0 Then
            Dim result As New Utente()
            result.USER_ID = dtUtente.Rows(0)("USER_ID").ToString
            result.USER_LOGIN = dtUtente.Rows(0)("USER_LOGIN").ToString
            result.USER_SID = dtUtente.Rows(0)("USER_SID").ToString
            result.USER_DOMINIO = dtUtente.Rows(0)("USER_DOMINIO").ToString
            result.USER_GRUPPO = dtUtente.Rows(0)("USER_GRUPPO").ToString
            result.USER_SUPER = dtUtente.Rows(0)("USER_SUPER").ToString
            result.USER_SPECIAL_AUTH = dtUtente.Rows(0)("USER_SPECIAL_AUTH").ToString
            result.USER_TEMPLATE = dtUtente.Rows(0)("USER_TEMPLATE").ToString
            result.USER_ADMIN = dtUtente.Rows(0)("USER_ADMIN").ToString
            result.USER_ADMIN_TYPE = dtUtente.Rows(0)("USER_ADMIN_TYPE").ToString
            result.USER_LEVEL = dtUtente.Rows(0)("USER_LEVEL").ToString
            result.USER_LINKED = dtUtente.Rows(0)("USER_LINKED").ToString
            result.USER_PASSWD = dtUtente.Rows(0)("USER_PASSWD").ToString
            result.USER_NOME = dtUtente.Rows(0)("USER_NOME").ToString
            result.USER_COGNOME = dtUtente.Rows(0)("USER_COGNOME").ToString
            result.USER_INDIRIZZO = dtUtente.Rows(0)("USER_INDIRIZZO").ToString
            result.USER_CITTA = dtUtente.Rows(0)("USER_CITTA").ToString
            result.USER_CAP = dtUtente.Rows(0)("USER_CAP").ToString
            result.USER_NAZIONE = dtUtente.Rows(0)("USER_NAZIONE").ToString
            result.USER_TELEFONO = dtUtente.Rows(0)("USER_TELEFONO").ToString
            result.USER_CELLULARE = dtUtente.Rows(0)("USER_CELLULARE").ToString
            result.USER_FAX = dtUtente.Rows(0)("USER_FAX").ToString
            ' IIf evaluates both branches, but AndAlso stops String.IsNullOrEmpty from running on
            ' a DBNull. A DBNull or empty value yields Nothing and any other value is kept as is:
            ' DBNull gives Nothing, "" gives Nothing, and "123" gives "123".
            result.USER_INTERNOTEL = IIf(Not IsDBNull(dtUtente.Rows(0)("USER_INTERNOTEL")) AndAlso Not String.IsNullOrEmpty(dtUtente.Rows(0)("USER_INTERNOTEL")), dtUtente.Rows(0)("USER_INTERNOTEL"), Nothing)
            result.USER_EMAIL = dtUtente.Rows(0)("USER_EMAIL").ToString
            ' Any exception while reading USER_FOTO, such as a missing column or a failed
            ' conversion, is swallowed here. The photo is then left unassigned and the rest of the
            ' mapping still runs.
            Try
                result.USER_FOTO = IIf(Not IsDBNull(dtUtente.Rows(0)("USER_FOTO")), dtUtente.Rows(0)("USER_FOTO"), Nothing)
            Catch ex As Exception
            End Try

            result.USER_NOTE = dtUtente.Rows(0)("USER_NOTE").ToString
            ' These flag columns are assigned as raw values, without ToString or a DBNull check.
            ' Whether a DBNull here converts or throws depends on the type of the Utente property.
            result.USER_ATTIVO = dtUtente.Rows(0)("USER_ATTIVO")
            result.USER_ELIMINATO = dtUtente.Rows(0)("USER_ELIMINATO")
            result.USER_ABILITAAPI = dtUtente.Rows(0)("USER_ABILITAAPI")
            result.USER_ABILITASCHEDE = dtUtente.Rows(0)("USER_ABILITASCHEDE")
            result.USER_CAMPAGNETPL = dtUtente.Rows(0)("USER_CAMPAGNETPL")
            result.USER_MENUAUTOOPEN = dtUtente.Rows(0)("USER_MENUAUTOOPEN")
            result.USER_MENUAUTOLOCK = dtUtente.Rows(0)("USER_MENUAUTOLOCK")
            result.USER_MENUINITIAL = dtUtente.Rows(0)("USER_MENUINITIAL").ToString
            result.USER_LASTGRID = dtUtente.Rows(0)("USER_LASTGRID").ToString
            result.USER_LASTPARAMGRID = dtUtente.Rows(0)("USER_LASTPARAMGRID").ToString
            result.USER_LASTVSKDGRID = dtUtente.Rows(0)("USER_LASTVSKDGRID").ToString
            result.USER_LASTSHEET = dtUtente.Rows(0)("USER_LASTSHEET").ToString
            result.USER_LASTROWSHEET = dtUtente.Rows(0)("USER_LASTROWSHEET").ToString
            result.USER_LASTVSKDSHEET = dtUtente.Rows(0)("USER_LASTVSKDSHEET").ToString
            result.UTENTEELIMINA = dtUtente.Rows(0)("UTENTEELIMINA").ToString
            ' Same null-or-empty rule as USER_INTERNOTEL: a DBNull or empty date column leaves
            ' DATAELIMINA as Nothing.
            result.DATAELIMINA = IIf(Not IsDBNull(dtUtente.Rows(0)("DATAELIMINA")) AndAlso Not String.IsNullOrEmpty(dtUtente.Rows(0)("DATAELIMINA")), dtUtente.Rows(0)("DATAELIMINA"), Nothing)
            result.USER_ECCEZIONI = dtUtente.Rows(0)("USER_ECCEZIONI").ToString
            result.USER_DESIGNSCHEDE = dtUtente.Rows(0)("USER_DESIGNSCHEDE").ToString
            result.USER_READONLY = dtUtente.Rows(0)("USER_READONLY")
            result.USER_GOOGLE_ENABLE = dtUtente.Rows(0)("USER_GOOGLE_ENABLE")
            result.USER_GOOGLE_LOGIN = dtUtente.Rows(0)("USER_GOOGLE_LOGIN").ToString
            result.USER_GOOGLE_PASSWORD = dtUtente.Rows(0)("USER_GOOGLE_PASSWORD").ToString
            result.USER_ADMINCAMPICALC = dtUtente.Rows(0)("USER_ADMINCAMPICALC")
            result.USER_ENABLE_FORWARD_MESSAGE = dtUtente.Rows(0)("USER_ENABLE_FORWARD_MESSAGE").ToString
            result.UTENTEMODIFICA = dtUtente.Rows(0)("UTENTEMODIFICA").ToString
            result.DATAMODIFICA = IIf(Not IsDBNull(dtUtente.Rows(0)("DATAMODIFICA")) AndAlso Not String.IsNullOrEmpty(dtUtente.Rows(0)("DATAMODIFICA")), dtUtente.Rows(0)("DATAMODIFICA"), Nothing)
            result.DATAEDITPASSWORD = IIf(Not IsDBNull(dtUtente.Rows(0)("DATAEDITPASSWORD")) AndAlso Not String.IsNullOrEmpty(dtUtente.Rows(0)("DATAEDITPASSWORD")), dtUtente.Rows(0)("DATAEDITPASSWORD"), Nothing)

            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds the smaller UtenteWeb projection from the first row, with the same Nothing result for
    ''' a null or empty table. Password, group, Google and menu columns are not read here;
    ''' DATAEDITPASSWORD is.
    ''' </summary>
    Public Function SetValuesUserWeb(ByVal dtUtente As DataTable) As UtenteWeb
        If Not dtUtente Is Nothing AndAlso dtUtente.Rows.Count > 0 Then
            Dim result As New UtenteWeb()
            result.USER_LOGIN = dtUtente.Rows(0)("USER_LOGIN").ToString
            result.USER_SID = dtUtente.Rows(0)("USER_SID").ToString
            result.USER_ID = dtUtente.Rows(0)("USER_ID").ToString
            result.USER_DOMINIO = dtUtente.Rows(0)("USER_DOMINIO").ToString
            result.USER_NOME = dtUtente.Rows(0)("USER_NOME").ToString
            result.USER_COGNOME = dtUtente.Rows(0)("USER_COGNOME").ToString
            result.USER_INDIRIZZO = dtUtente.Rows(0)("USER_INDIRIZZO").ToString
            result.USER_CITTA = dtUtente.Rows(0)("USER_CITTA").ToString
            result.USER_CAP = dtUtente.Rows(0)("USER_CAP").ToString
            result.USER_NAZIONE = dtUtente.Rows(0)("USER_NAZIONE").ToString
            result.USER_TELEFONO = dtUtente.Rows(0)("USER_TELEFONO").ToString
            result.USER_CELLULARE = dtUtente.Rows(0)("USER_CELLULARE").ToString
            result.USER_FAX = dtUtente.Rows(0)("USER_FAX").ToString
            result.USER_INTERNOTEL = IIf(Not IsDBNull(dtUtente.Rows(0)("USER_INTERNOTEL")) AndAlso Not String.IsNullOrEmpty(dtUtente.Rows(0)("USER_INTERNOTEL")), dtUtente.Rows(0)("USER_INTERNOTEL"), Nothing)
            result.USER_EMAIL = dtUtente.Rows(0)("USER_EMAIL").ToString
            result.USER_ADMIN = dtUtente.Rows(0)("USER_ADMIN")
            result.USER_ATTIVO = dtUtente.Rows(0)("USER_ATTIVO")
            result.USER_ELIMINATO = dtUtente.Rows(0)("USER_ELIMINATO")
            result.USER_READONLY = dtUtente.Rows(0)("USER_READONLY")
            result.DATAEDITPASSWORD = IIf(Not IsDBNull(dtUtente.Rows(0)("DATAEDITPASSWORD")) AndAlso Not String.IsNullOrEmpty(dtUtente.Rows(0)("DATAEDITPASSWORD")), dtUtente.Rows(0)("DATAEDITPASSWORD"), Nothing)
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Loads the attributes of the ambito with the same "1,4" / False arguments that
    ''' GetFieldStringToSave uses. It hands them with params to MongoConnector.ParseFiltroRicerca,
    ''' which produces the returned filter string.
    ''' </summary>
    Public Function GetMongoFilter(ByVal params As String, ByVal ambito As String) As String
        Dim dtAttributi As DataTable = wsAttributi.getAttributiByAmbito(ambito, "1,4", False)
        Return MongoDrake.MongoConnector.ParseFiltroRicerca(params, dtAttributi)
    End Function
#End Region

    ''' <summary>
    ''' Deletes each id in ItemIds on its own and returns how many statements ExecuteSQLCommand
    ''' reported as successful. There is no As clause, so the result is an Object. In mode G with a
    ''' grant of 0 it is the string "0" instead of the count. Single quotes in every value placed
    ''' into SQL are doubled before concatenation.
    ''' </summary>
    Public Function DeleteItems(ByVal UserSID As String, ByVal Ambito As String, ByVal ItemIds As List(Of String), ByVal Mode As String, ByVal IdAclGriglia As String, ByVal UserId As String, ByVal UserDom As String)
        Dim countDeleted As Integer = 0
        For i As Integer = 0 To ItemIds.Count - 1
            Try
                ' Resolves the main table of the ambito through TabGriglie joined to CRM_MODULI,
                ' once per item and inside the Try. A lookup failure is therefore logged against
                ' that item and the loop moves on.
                Dim TableName As String = MyUtil.QueryScalar(Data.CommandType.Text, "SELECT TABPRINCIPALE FROM TabGriglie INNER JOIN CRM_MODULI ON TabGriglie.tplScheda = CRM_MODULI.MODULO WHERE menugriglia = '" & Replace(Ambito, "'", "''") & "'", "WcfDataManager.svc.vb r315", "", "")
                Dim SqlString As String = ""
                ' "L" marks the row ELIMINATO = 1 and stamps DATAMODIFICA/UTENTEMODIFICA, "F"
                ' deletes the row, and "G" chooses between these from the grid ACL. Any other Mode
                ' leaves SqlString empty, so nothing runs and the count does not grow.
                Select Case Mode
                    Case "L" 'logica
                        SqlString = "UPDATE " & TableName & " SET ELIMINATO = 1, DATAMODIFICA = getdate(), UTENTEMODIFICA = '" & Replace(UserId.ToString, "'", "''") & "' WHERE CRM_CHIAVETAB = '" & Replace(ItemIds(i), "'", "''") & "'"
                    Case "F" 'fisica
                        SqlString = "DELETE FROM " & TableName & " WHERE CRM_CHIAVETAB = '" & Replace(ItemIds(i), "'", "''") & "'"
                    Case "G" 'permessi griglia ACL
                        Dim GrantDeleteValue As String = ""
                        ' With no IdAclGriglia the standard ACL of the grid is used. A row applies
                        ' when its utenti list contains the user's domain between pipes, or
                        ' ALLDOM. For example, utenti "|DOM1|DOM2|" matches UserDom "DOM1".
                        If String.IsNullOrEmpty(IdAclGriglia) Then
                            'prendo i permessi della ACL standard sulla griglia
                            Dim sSqlS As String = "SELECT grDelete FROM TabGriglieACL WHERE [Standard] = 1 AND (utenti LIKE '%|" & Replace(UserDom.ToString, "'", "''") & "|%' OR utenti LIKE '%|ALLDOM|%') AND idGriglia IN (SELECT id FROM TabGriglie WHERE menugriglia = '" & Replace(Ambito, "'", "''") & "')"
                            Dim dtS As DataTable = MyUtil.GetDataSet(Data.CommandType.Text, sSqlS, "dsTipoCanc", "", System.Web.HttpContext.Current.Session.SessionID, UserId).Tables(0)
                            ' Only the first matching ACL row counts. If none matches, Rows(0)
                            ' throws, the exception is logged, and this item is skipped. The CInt
                            ' result is stored in a String variable and compared as text below.
                            GrantDeleteValue = CInt(dtS.Rows(0)("grDelete"))
                        Else
                            'prendo i permessi della ACL specificata sulla griglia
                            Dim sSqlN As String = "SELECT grDelete FROM TabGriglieACL WHERE id = " & CLng(IdAclGriglia).ToString & " AND (utenti LIKE '%|" & Replace(UserDom.ToString, "'", "''") & "|%' OR utenti LIKE '%|ALLDOM|%') AND idGriglia IN (SELECT id FROM TabGriglie WHERE menugriglia = '" & Replace(Ambito, "'", "''") & "')"
                            Dim dtN As DataTable = MyUtil.GetDataSet(Data.CommandType.Text, sSqlN, "dsTipoCanc", "", System.Web.HttpContext.Current.Session.SessionID, UserId).Tables(0)
                            GrantDeleteValue = CInt(dtN.Rows(0)("grDelete"))
                        End If
                        ' "0" returns at once, so later ids are not processed and countDeleted,
                        ' including rows already deleted earlier in the loop, is not returned. "1"
                        ' runs the same soft delete as mode L and "2" the same physical delete as
                        ' mode F. Any other grant value leaves SqlString empty.
                        Select Case GrantDeleteValue.ToString
                            Case "0" 'elimina nessuno
                                'non posso eliminare nessun record
                                Return "0"
                            Case "1" 'elimina quelli che ha creato lox stess
                                SqlString = "UPDATE " & TableName & " SET ELIMINATO = 1, DATAMODIFICA = getdate(), UTENTEMODIFICA = '" & Replace(UserId.ToString, "'", "''") & "' WHERE CRM_CHIAVETAB = '" & Replace(ItemIds(i), "'", "''") & "'"
                            Case "2" 'elimina tutti
                                SqlString = "DELETE FROM " & TableName & " WHERE CRM_CHIAVETAB = '" & Replace(ItemIds(i), "'", "''") & "'"
                        End Select
                End Select
                ' AndAlso skips the database call when no statement was built. The counter only
                ' grows when ExecuteSQLCommand returns True.
                If Not String.IsNullOrEmpty(SqlString) AndAlso MyUtil.ExecuteSQLCommand(SqlString, "WcfUtility.svc.vb r318", "", Data.CommandType.Text, "") Then
                    countDeleted += 1
                End If
            Catch ex As Exception
                ' The log records the failing id and mode. Because the Catch sits inside the loop,
                ' one bad item does not stop the remaining ones.
                MyUtil.ScriviLog(General.General.MessageType.Errore, "DeleteItems", ex.Message.ToString, "WcfUtility.svc.vb", "", "RecuperoInfo tabella o update/delete su id: " & ItemIds(i) & ", mode: " & Mode, "")
            End Try
        Next
        Return countDeleted
    End Function

    ''' <summary>
    ''' Returns every row and column of CRM_AMBITI, without filtering.
    ''' </summary>
    Public Function GetAmbiti() As DataTable
        Dim sSql As String = "SELECT * FROM CRM_AMBITI"

        Return MyUtil.GetDataTable(Data.CommandType.Text, sSql, "dtAmbiti", "WcfUtility.svc r2137", "", "")

    End Function

    ''' <summary>
    ''' Builds a pipe-delimited FIELDNAME|VALUE| string from DataToSave, where item(0) is the field
    ''' name and item(1) the value. Example: [["NOME","Rossi"],["DESCR","x"]] with lingua "" gives
    ''' "NOME|Rossi|DESCR|x|". With a lingua, fields whose attribute has INLINGUA = 1 get the code
    ''' returned by getLingua appended to the name. IdDominio must convert with CInt in that branch.
    ''' </summary>
    Public Function GetFieldStringToSave(ByVal IdDominio As String, ByVal Ambito As String, ByVal lingua As String, ByVal DataToSave As List(Of List(Of String))) As String
        Dim idDom As String = IdDominio
        Dim dtAttributi As DataTable = wsAttributi.getAttributiByAmbito(Ambito, "1,4", False)
        Dim Lingua_Codifica As String
        Dim retS As String = ""
        If lingua = "" Then
            For Each myItem As List(Of String) In DataToSave
                retS &= myItem(0) & "|" & myItem(1) & "|" 'FIELDNAME|VALORE|
            Next
        Else
            Lingua_Codifica = getLingua(CInt(idDom), lingua)
            For Each myItem As List(Of String) In DataToSave
                ' The comparison upper-cases only the incoming name, so the Fieldname values in
                ' the attribute table must already be upper case to match. In VB, indexing this
                ' query with (0) uses ElementAtOrDefault, so an unmatched field gives Nothing and
                ' is written without a language suffix.
                Dim Field = dtAttributi.AsEnumerable().Where(Function(sf) sf("Fieldname").ToString = myItem(0).ToString.ToUpper).Select(Function(info) New With {Key .InLingua = info.Field(Of Int32)("INLINGUA")})
                If Not Field(0) Is Nothing AndAlso Field(0).InLingua = 1 Then
                    retS &= myItem(0) & Lingua_Codifica & "|" & myItem(1) & "|"
                Else
                    retS &= myItem(0) & "|" & myItem(1) & "|"
                End If
            Next
        End If

        ' The attribute table is disposed only on the normal path; an exception above skips this
        ' line.
        dtAttributi.Dispose()
        Return retS
    End Function
#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposedValue guard makes repeated calls harmless. With disposing True the helper
        ' objects are only dereferenced, and Dispose is not called on them.
        If Not Me.disposedValue Then
            If disposing Then
                Me.wData = Nothing
                Me.GridSettings = Nothing
                Me.MyUtil = Nothing
                Me.wsLogin = Nothing
                Me.wsDomini = Nothing
                Me.wsAttributi = Nothing
                Me.wsGriglie = Nothing
            End If

        End If
        ' The flag is set whether or not disposing is True, so the guard holds for either kind of
        ' call.
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' The explicit Dispose call already did the cleanup, so finalization is suppressed for
        ' this instance.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    ''' <summary>
    ''' Runs the synchronous GetTabDataDrp on a thread-pool thread and awaits it with
    ''' ConfigureAwait(False), so the continuation does not resume on the captured request context.
    ''' The session is passed in as SessionSt because code on a pool thread cannot rely on
    ''' HttpContext.Current. The GridSettings parameter shadows the field of the same name.
    ''' </summary>
    Public Async Function GetDataDrpAsync(ByVal codice As String, ByVal table As String, ByVal idAttr As Decimal, ByVal autoGen As Integer, ByVal inLingua As Integer, ByVal codLingua As String, ByVal Ambito As String, ByVal SessionSt As HttpSessionState, ByVal fieldname As String, ByVal GridSettings As ParamGriglie) As Task(Of DataTable)
        Dim GetDataDrp As DataTable
        '*** 20190509 - problemi bandi dal tavolo
        GetDataDrp = Await Task.Run(Function()
                                        Dim result As DataTable = GetTabDataDrp(codice, table, idAttr, autoGen, inLingua, codLingua, Ambito, SessionSt, fieldname, GridSettings)
                                        Return result
                                    End Function).ConfigureAwait(False)
        Return GetDataDrp
    End Function
#End Region

#Region "websocket per il messaggio dei dati da salvare in drake su mongo"
    ''' <summary>
    ''' Invio messaggio in coda per il salvataggio dei dati su mongo
    ''' </summary>
    Public Async Sub SendDrakeDataWS(ByVal UserSID As String, ByVal ConnectionId As String, ByVal data As List(Of Hashtable))
        ' As an Async Sub this cannot be awaited by its caller, so every failure must be caught
        ' and logged here. It first sends {"Total":n} and then the data in JSON batches of up to
        ' 1000. For 2500 items that is Total 2500, then items 0–999, 1000–1999 and 2000–2499. An
        ' empty list sends only {"Total":0}.
        Try
            Await wsMan.SendHubMessage(UserSID, "{""Total"":" + data.Count.ToString + "}", 6, Nothing)
            For i As Integer = 0 To data.Count - 1 Step 1000
                ' Skip/Take pick the slice for this step, and the last slice may be shorter than
                ' 1000.
                Dim body As List(Of Hashtable) = data.Skip(i).Take(1000).ToList
                Await wsMan.SendHubMessage(UserSID, JsonConvert.SerializeObject(body), 6, Nothing)
            Next
        Catch ex As Exception
            MyUtil.ScriviLog(General.General.MessageType.Errore, "SendDrakeDataWS", ex.Message.ToString, "WcfUtility.svc.vb", "", "Invio messaggio hub per utente: " & UserSID, "")
        End Try
    End Sub
#End Region

End Class
