' Starts promotion workflows by queueing their steps and then announcing them on the activity hub.
' Matching promotions are looked up first, and each is resolved to its process definition and that
' process's step details. Each step is written as one queue record through Schede.saveDataField.
' The caller's JSON is then extended with the list of new process types and their parameters and
' sent on. Both constructors build the settings, the MyUtil helper and the WcfUtility data helper
' before calling init, which needs MyUtil to exist.
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json.JsonConvert
Imports Wcf_WsClasses.wsGetWData
Imports System.CodeDom.Compiler
Imports System.Collections.Generic
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class WfPromoManager

    Private GridSettings As General.ParamGriglie
    Private MyUtil As General.General

    Dim wsUtility As WcfUtility

    Dim wsLogin As Login


    Sub New()

        GridSettings = New General.ParamGriglie
        MyUtil = New General.General(GridSettings)
        wsUtility = New WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
        init()
    End Sub

    Sub New(ByVal cliente As String, ByVal server As String, ByVal url As String)

        GridSettings = New General.ParamGriglie(cliente, server, url)
        MyUtil = New General.General(GridSettings)
        wsUtility = New WcfUtility(cliente, server, url)
        init()

    End Sub

    ''' <summary>
    ''' MyUtil must get its connection string and database type before Login is built around it,
    ''' because Login is handed this same MyUtil.
    ''' </summary>
    Private Sub init()

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData
        wsLogin = New Login(GridSettings, MyUtil)


    End Sub

    ''' <summary>
    ''' Returns True after queueing and False after logging any exception. How ProcessCodes is read
    ''' depends on the mode. In Debug mode it holds promotion codes. With DoAllPromos, only its
    ''' first item is used, as a reference date. Otherwise each item is matched against either the
    ''' promotion code or _CodPromo.
    ''' </summary>
    Public Function StartWF(UserSid As String, skd As Schede, JsonParam As String, ProcessCodes As List(Of String), Debug As Boolean, Optional DoAllPromos As Boolean = True) As Boolean

        Try

            ' Rows(0) throws for an unknown SID, so the run ends in the Catch and returns False.
            Dim Dominio As Object = wsLogin.getDatiUtenteBySID(UserSid).Rows(0).Item("USER_DOMINIO")

            Dim CampiPromo As List(Of String) = {"vCMS_TabPromozioni._CategoriaPromo", "vCMS_TabPromozioni._NomePromo", "vCMS_TabPromozioni._DataStart", "vCMS_TabPromozioni._DataEnd", "vCMS_TabPromozioni._IdProcesso"}.ToList


            Dim PromoTable As DataTable

            If Debug Then

                ' Quotes are doubled because the filter is embedded in a quoted text. For codes A
                ' and B the filter reads CODICE IN(''A'',''B''). An empty list yields IN(''''),
                ' which matches only an empty code.
                PromoTable = wsUtility.GetDatiByFields(UserSid, "PROMOANA", CampiPromo, " AND vCMS_TabPromozioni.CODICE IN(''" & String.Join("'',''", ProcessCodes.Select(AddressOf QuoteFilterValue)) & "'') /*AND vCMS_TabPromozioni._CategoriaPromo <> ''99''*/ ORDER BY _CategoriaPromo", 0, 0, "", False, "", False, True)


            Else

                If DoAllPromos Then

                    Dim CurrDate As String

                    ' The date is compared against each promotion's start and end dates after a
                    ' DATETIME cast. With no codes, the current time in yyyy-MM-dd HH:mm:ss is
                    ' used.
                    If ProcessCodes.Count > 0 Then
                        CurrDate = ProcessCodes(0)
                    Else
                        CurrDate = Now.ToString("yyyy-MM-dd HH:mm:ss")

                    End If

                    PromoTable = wsUtility.GetDatiByFields(UserSid, "PROMOANA", CampiPromo, " AND ''" & QuoteFilterValue(CurrDate) & "'' BETWEEN CAST(_DataStart AS DATETIME) AND CAST(_DataEnd AS DATETIME) /*AND vCMS_TabPromozioni._CategoriaPromo <> ''99''*/ ORDER BY _CategoriaPromo", 0, 0, "", False, "", False, True)

                Else
                    PromoTable = wsUtility.GetDatiByFields(UserSid, "PROMOANA", CampiPromo, " AND (vCMS_TabPromozioni.CODICE IN(''" & String.Join("'',''", ProcessCodes.Select(AddressOf QuoteFilterValue)) & "'') OR vCMS_TabPromozioni._CodPromo IN(''" & String.Join("'',''", ProcessCodes.Select(AddressOf QuoteFilterValue)) & "'')) /*AND vCMS_TabPromozioni._CategoriaPromo <> ''99''*/ ORDER BY _CategoriaPromo", 0, 0, "", False, "", False, True)

                End If

            End If


            ' Only the part before the first semicolon is kept, so "P01;Name" gives "P01".
            ' Duplicate codes do no harm inside the IN list.
            Dim ProcessToAssign As List(Of String) = PromoTable.AsEnumerable.Select(Function(p) p("vCMS_TabPromozioni._IdProcesso").ToString.Split(";")(0)).ToList


            Dim CampiProc As New List(Of String)

            CampiProc.Add("vCMS_TabPromoProcessi.CODICE")
            CampiProc.Add("vCMS_TabPromoProcessi._NomeProcesso")
            CampiProc.Add("vmCMS_TabPromoProcessi._Nome")
            CampiProc.Add("vmCMS_TabPromoProcessi._Valore")

            ' A process can return several rows, one per name and value parameter. Later code
            ' takes the first row for identity and all rows for the parameters.
            Dim ProcTable As DataTable = wsUtility.GetDatiByFields(UserSid, "PROMOPROCESSI", CampiProc, " AND vCMS_TabPromoProcessi.CODICE IN (''" & String.Join("'',''", ProcessToAssign.Select(AddressOf QuoteFilterValue)) & "'')", 0, 0, "", False, "", False, True)


            Dim CampiProcDett As New List(Of String)

            CampiProcDett.Add("vCMS_TabPromoProcessiDett._StepCode")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._ConfrontoValore1")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._ConfrontoValore2")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._ConfrontoOperatore")

            CampiProcDett.Add("vCMS_TabPromoProcessiDett._ConfrontoTipo")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._Ambito")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._Campo")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._Operazione")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._Filtro")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._VariabileResult")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._VariabileTipo")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._ValoreVariabile")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._JsonParametriCustom")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._NextStep1")
            CampiProcDett.Add("vCMS_TabPromoProcessiDett._NextStep2")

            CampiProcDett.Add("vCMS_TabPromoLibraries._Libreria")
            CampiProcDett.Add("vCMS_TabPromoLibraries._Classe")
            CampiProcDett.Add("vCMS_TabPromoLibraries._Metodo")

            Dim ProcessList As New List(Of String)

            Dim ProcessArgList As New Dictionary(Of String, Object)

            For Each PromoProc In PromoTable.Rows

                ' If no process row matches, this is Nothing and the promo is skipped.
                Dim ProcessValues = ProcTable.AsEnumerable.Where(Function(proc) PromoProc("vCMS_TabPromozioni._IdProcesso").ToString.Split(";")(0) = proc("vCMS_TabPromoProcessi.CODICE")).FirstOrDefault

                If ProcessValues Is Nothing Then Continue For

                ' The tick count keeps keys distinct between promotions. Two promotions on the
                ' same process within one tick would produce the same key, and the Add below would
                ' throw.
                Dim NewType = "PROCESS_" & ProcessValues("vCMS_TabPromoProcessi.CODICE").ToString & "_" & Now.Ticks.ToString


                Dim ProcessParams = ProcTable.AsEnumerable.Where(Function(proc) PromoProc("vCMS_TabPromozioni._IdProcesso").ToString.Split(";")(0) = proc("vCMS_TabPromoProcessi.CODICE")).Select(Function(proc) New With {.Nome = proc("vmCMS_TabPromoProcessi._Nome"), .Valore = proc("vmCMS_TabPromoProcessi._Valore")}).ToList

                ProcessArgList.Add(NewType, ProcessParams)

                ' Runs one detail query per resolved promotion. It uses the full process code from
                ' the process table, not the split promotion field.
                Dim PromoDetProc As DataTable = wsUtility.GetDatiByFields(UserSid, "PROMODETTPROC", CampiProcDett, " AND vCMS_TabPromoProcessiDett._IdProcesso = ''" + QuoteFilterValue(ProcessValues("vCMS_TabPromoProcessi.CODICE").ToString) + "''", 0, 0, "", False, "", False, True)


                ' Fields that store "code;description" keep only the code. The others stay as the
                ' raw cell objects.
                Dim PromoDetList = PromoDetProc.AsEnumerable.Select(Function(d) New With {
                    .StepCode = d("vCMS_TabPromoProcessiDett._StepCode"),
                    .ConfrontoValore1 = d("vCMS_TabPromoProcessiDett._ConfrontoValore1"),
                    .ConfrontoValore2 = d("vCMS_TabPromoProcessiDett._ConfrontoValore2"),
                    .ConfrontoOperatore = d("vCMS_TabPromoProcessiDett._ConfrontoOperatore").ToString.Split(";")(0),
                    .ConfrontoTipo = d("vCMS_TabPromoProcessiDett._ConfrontoTipo").ToString.Split(";")(0),
                    .Ambito = d("vCMS_TabPromoProcessiDett._Ambito").ToString.Split(";")(0),
                    .Campo = d("vCMS_TabPromoProcessiDett._Campo").ToString.Split(";")(0),
                    .Operazione = d("vCMS_TabPromoProcessiDett._Operazione").ToString.Split(";")(0),
                    .Filtro = d("vCMS_TabPromoProcessiDett._Filtro"),
                    .VariabileResult = d("vCMS_TabPromoProcessiDett._VariabileResult"),
                    .VariabileTipo = d("vCMS_TabPromoProcessiDett._VariabileTipo").ToString.Split(";")(0),
                    .ValoreVariabile = d("vCMS_TabPromoProcessiDett._ValoreVariabile"),
                    .NextStep1 = d("vCMS_TabPromoProcessiDett._NextStep1"),
                    .NextStep2 = d("vCMS_TabPromoProcessiDett._NextStep2"),
                    .Libreria = d("vCMS_TabPromoLibraries._Libreria").ToString.Split(";")(0),
                    .Classe = d("vCMS_TabPromoLibraries._Classe"),
                    .Metodo = d("vCMS_TabPromoLibraries._Metodo"),
                    .ParametriCustom = d("vCMS_TabPromoProcessiDett._JsonParametriCustom").ToString}).ToList

                ' If a later promotion fails, the steps already saved stay written even though the
                ' method returns False.
                ProcessList.Add(NewType)

                For Each DetProcess In PromoDetList

                    ' Type ties all steps of one run together, and Step orders them. Parametri is
                    ' a JSON array whose single item is the step detail serialized again as a
                    ' string, for example ["{\"StepCode\":...}"].
                    Dim ParamsToSave As New List(Of String())
                    ParamsToSave.Add({"vCRM_QUEUE_STEPS.CRM_DOMINIO", Dominio})
                    ParamsToSave.Add({"vCRM_QUEUE_STEPS.PercorsoLibreria", DetProcess.Libreria})
                    ParamsToSave.Add({"vCRM_QUEUE_STEPS.Classe", DetProcess.Classe})
                    ParamsToSave.Add({"vCRM_QUEUE_STEPS.Operazione", DetProcess.Metodo})
                    ParamsToSave.Add({"vCRM_QUEUE_STEPS.Parametri", JsonConvert.SerializeObject({JsonConvert.SerializeObject(DetProcess)})})
                    ParamsToSave.Add({"vCRM_QUEUE_STEPS.Type", NewType})
                    ParamsToSave.Add({"vCRM_QUEUE_STEPS.Step", DetProcess.StepCode})

                    skd.saveDataField("QUEUESTEPS", "QUEUESTEPSMOD", "", ParamsToSave.ToArray, UserSid, "", True)

                Next

            Next

            Dim JsonSerializer As New System.Web.Script.Serialization.JavaScriptSerializer

            ' JsonParam must be a JSON object. If it already has a ProcessList or ProcessArgsList
            ' key, Add throws and the method returns False.
            Dim jsonParsed As Dictionary(Of String, Object) = JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(JsonParam)

            jsonParsed.Add("ProcessList", ProcessList.ToArray)
            jsonParsed.Add("ProcessArgsList", ProcessArgList)

            Dim WsManer As New WebSocketManager(GridSettings)

            ' StartWF returns True without waiting for this call, so hub failures only reach the
            ' log.
            WsManer.AddHubActivity(Newtonsoft.Json.JsonConvert.SerializeObject(jsonParsed), "PROMO", UserSid)


            Return True

        Catch ex As Exception

            MyUtil.ScriviLog(General.General.MessageType.Errore, "StartWF", ex.Message, "WFPromoManager.vb r 184", "WORKFLOW", "", "")
            Return False

        End Try


    End Function

    ' Filter values sit inside a quoted filter text, so each single quote is doubled for both levels.
    Private Shared Function QuoteFilterValue(value As String) As String
        ' A null value becomes empty. O'B becomes O''''B, which the outer quoting level turns into
        ' O''B, a single quote inside the SQL literal.
        Return If(value, "").Replace("'", "''''")
    End Function


End Class
