Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports SchedulerCore
Imports SchedulerCore.WcfScheduler
Imports SchedulerCore.WcfScheduler.DataContractClasses
Imports SchedulerCore.WcfScheduler.DataContractClasses.Classes


''' <summary>
''' Each request gets a fresh instance under InstanceContextMode.PerCall, so the fields below,
''' including the database helper and the login object, are never shared between concurrent calls
''' despite ConcurrencyMode.Multiple. The AspNetCompatibilityRequirements attribute set to Required
''' means the host must enable ASP.NET compatibility mode, or the service will not activate.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WcfSchedulerManager
    Implements IWcfSchedulerManager
    ''' <summary>
    ''' Fixed text returned as-is by getVersion; nothing else in the class reads or changes it.
    ''' </summary>
    Private _version As String = "1.0.C"
    <WebInvoke(UriTemplate:="/getVersion", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getVersion() As String Implements IWcfSchedulerManager.getVersion
        Return _version
    End Function
    ''' <summary>
    ''' Holds the connection settings that the class reads: DataConn and dbTypeData when MyUtil is
    ''' built, and DataConnSQL in GetActivitiesByID.
    ''' </summary>
    Private GridSettings As New General.ParamGriglie
    ''' <summary>
    ''' Field initializers run in declaration order, so GridSettings already exists when this line
    ''' reads its DataConn and dbTypeData; moving this declaration above GridSettings would leave it
    ''' unset. Every query in the class goes through this helper.
    ''' </summary>
    Private MyUtil As New General.General(GridSettings.DataConn, GridSettings.dbTypeData)
    ''' <summary>
    ''' Used only by GetTree, GetUser and ChangeDefaultTechArea to resolve the caller's SID before
    ''' doing any work.
    ''' </summary>
    Private WcfLogin As WcfLogin

    Public Sub New()
        ' Built once per instance, which under PerCall means once per request.
        WcfLogin = New WcfLogin
    End Sub

    <WebInvoke(UriTemplate:="/GetTree", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetTree(UserSID As String, idResource As Integer, idTechArea As Integer, start As Date, [end] As Date) As DataSet Implements IWcfSchedulerManager.GetTree
        ' A SID that getDatiUtenteBySID cannot resolve returns Nothing here, and the method stops
        ' before touching the database.
        Dim checkAuth = WcfLogin.getDatiUtenteBySID(UserSID)
        If checkAuth Is Nothing Then
            Return Nothing
        End If
        ' Records how far the Try block got, so the error log at the end shows the stage that
        ' failed, for example "step: 1" when the query itself threw.
        Dim myStep As Integer = 0
        Try
            myStep = 1
            ' Only the Year of start and end reaches the procedure, so two dates in the same year
            ' produce the same call. The ids are integers and go in as their text form.
            Dim cmdText As String = "EXEC [GetProgramTree] @RES_ID = '" + idResource.ToString + "', @TECHAREA_ID = '" + idTechArea.ToString + "', @START = '" + start.Year.ToString + "', @END = '" + [end].Year.ToString + "'"
            ' The table is named "dtTree"; that is the table name callers see inside the returned
            ' DataSet.
            Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, cmdText, "dtTree", "WcfScheduler.svc.vb r51", "", "")
            myStep = 2
            Dim ds As DataSet = New DataSet("ProgramsTree")
            myStep = 3
            ' The DataTable is added as-is to a new DataSet named "ProgramsTree". A DataTable can
            ' belong to only one DataSet, and this one is created fresh, so the Add does not
            ' conflict.
            ds.Tables.Add(dt)

            myStep = 4
            Return ds

        Catch ex As Exception
            ' Any exception is logged with its message and the last step reached, and the caller
            ' gets Nothing instead of a fault.
            MyUtil.ScriviLog(General.General.MessageType.Errore, "GetTree", ex.Message & ", step: " & myStep.ToString, "WcfSchedulerManager.svc.vb", "")
            Return Nothing

        End Try
    End Function

    <WebInvoke(UriTemplate:="/GetUser", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetUser(UserSID As String, winIdUser As String) As SchedulerCore.Core.User.DataUser Implements IWcfSchedulerManager.GetUser
        Dim checkAuth = WcfLogin.getDatiUtenteBySID(UserSID)
        If checkAuth Is Nothing Then
            Return Nothing
        End If
        Dim retVal As Core.User.DataUser
        ' CInt throws if winIdUser is not numeric text. A positive id loads that user through the
        ' id constructor; zero or a negative value returns an instance built by the parameterless
        ' constructor.
        If CInt(winIdUser) > 0 Then
            retVal = New SchedulerCore.Core.User.DataUser(CInt(winIdUser))
        Else
            retVal = New SchedulerCore.Core.User.DataUser()
        End If
        Return retVal
    End Function

    <WebInvoke(UriTemplate:="/ChangeDefaultTechArea", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function ChangeDefaultTechArea(UserSID As String, IdTecharea As Integer, winIdUser As String) As Boolean Implements IWcfSchedulerManager.ChangeDefaultTechArea
        Dim checkAuth = WcfLogin.getDatiUtenteBySID(UserSID)
        If checkAuth Is Nothing Then
            Return False
        End If
        ' winIdUser passes through SqlText, which doubles single quotes, while IdTecharea is an
        ' Integer and goes in as its text form.
        Dim cmdText As String = "UPDATE ANA_USERS SET CURRENT_ID_TECHAREA='" & IdTecharea.ToString & "' WHERE ID='" & SqlText(winIdUser) & "'"

        MyUtil.QueryScalar(CommandType.Text, cmdText, "WcfSchedulerManager.svc.vb r79", "", "")
        ' Returns True once the command has been sent. The value from QueryScalar is ignored, so
        ' True does not show whether any row matched the WHERE clause.
        Return True

    End Function

    ''' <summary>
    ''' Ritorno tutte le attività da visualizzare in griglia
    ''' </summary>
    ''' <param name="startTimeId">id temporale da cui partire per vsiualizzare le card</param>
    ''' <param name="endTimeId">id temporale da cui giungere per visualizzare le card</param>
    ''' <param name="idTechArea">id della techAreaq corrente</param>
    ''' <param name="sort">id della attività (non univoco) ATTENZIONE: sort può contenere più id di attività qualora se ne richieda la variazione\inserimento o l'espansione dei figli</param>
    ''' <returns></returns>
    <WebInvoke(UriTemplate:="/GetActivitiesByID", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetActivitiesByID(startTimeId As String, endTimeId As String, idTechArea As String, sort As List(Of String), schedmode As String, idUser As Integer, filterPG As String, filterWC As String) As List(Of ObjGridActivity) Implements IWcfSchedulerManager.GetActivitiesByID

        ' One ObjGridActivity per row of GetActivities whose start and end both map to a grid
        ' column. Rows that do not map are dropped, so the list can be shorter than the table.
        Dim toReturn As New List(Of ObjGridActivity)
        Dim connection As String = GridSettings.DataConnSQL

        'OCCUPAZIONE
        Dim commandText As String = "EXEC [GetActivitieOccupation]" + vbCrLf +
            " @sort = '''" + String.Join("''|''", sort.Select(Function(item) SqlText(item))) + "'''," + vbCrLf +
            " @starttimeid = '" + SqlText(startTimeId.ToString) + "'," + vbCrLf +
            " @endtimeid = '" + SqlText(endTimeId.ToString) + "', @idtechArea = '" + SqlText(idTechArea.ToString) + "'," + vbCrLf +
            " @iduser = '" + idUser.ToString + "'," + vbCrLf +
            " @Ragr = '" + SqlText(schedmode) + "'," + vbCrLf +
            " @filterWC = '" + SqlText(filterWC) + "'," + vbCrLf +
            " @filterPG = '" + SqlText(filterPG) + "'"

        ' The sort list is packed into a single parameter. Each item has its quotes doubled, the
        ' items are joined with ''|'', and the whole is wrapped in '''. For items A and B the text
        ' becomes @sort = '''A''|''B''', which T-SQL reads as the value 'A'|'B'. This first query
        ' supplies START_DATE, END_DATE and SORT for each activity.
        Dim dt As DataTable = Me.MyUtil.getDataTable(CommandType.Text, "EXEC GetActivities " + vbCrLf +
                                                                        "@sort = '''" + String.Join("''|''", sort.Select(Function(item) SqlText(item))) + "'''," + vbCrLf +
                                                                        "@starttimeid = '" + SqlText(startTimeId.ToString) + "'," + vbCrLf +
                                                                        " @endtimeid = '" + SqlText(endTimeId.ToString) + "'," + vbCrLf +
                                                                        "@idTechArea = '" + SqlText(idTechArea.ToString) + "'", "dsAct", "WcfSchedulerManager.svc.vb r143", "", "")


        ' This second query, built above from GetActivitieOccupation, returns per-column rows with
        ' SORT, COL, TOT_ORE and TOT_FORECAST. They are matched to the first table's rows by SORT.
        Dim dt2 As DataTable = Me.MyUtil.getDataTable(CommandType.Text, commandText, "dsAct2", "WcfScheduler.svc.vb r147", "", "")

        ' If either query returns Nothing, the method returns an empty list.
        If dt IsNot Nothing AndAlso dt2 IsNot Nothing Then
            Dim startDate As String
            Dim endDate As String

            For rc As Integer = 0 To dt.Rows.Count - 1

                ' Each stored id goes through GetDateFromID and then GetIdCellInMode with
                ' schedmode, giving the column key the grid uses. An empty result for either end
                ' excludes the row at the check below.
                startDate = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(dt.Rows(rc).Item("START_DATE")), schedmode)
                endDate = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(dt.Rows(rc).Item("END_DATE")), schedmode)

                Dim greenhead As String = dt.Rows(rc).Item("SORT").ToString()

                If Not String.IsNullOrEmpty(startDate) AndAlso Not String.IsNullOrEmpty(endDate) Then
                    Dim obj As New ObjGridActivity(startDate, endDate, dt.Rows(rc).Item("SORT").ToString(),
                                                   dt.Rows(rc).Item("SORT").ToString(), "",
                                                   "effortPrj",
                                                   "",
                                                   "icon-clock")
                    ' When the occupation query returned no rows, obj.Occupation keeps whatever
                    ' the ObjGridActivity constructor gave it.
                    If dt2.Rows.Count > 0 Then
                        obj.Occupation = New Dictionary(Of String, Double)
                        ' The query is deferred, so dt2 is filtered again for each activity row
                        ' when the For Each below runs. Field(Of String) requires SORT to be a
                        ' string column in dt2.
                        Dim f As EnumerableRowCollection(Of DataRow) = (From riga In dt2
                                                                        Where riga.Field(Of String)("SORT") = greenhead)
                        Dim totore As Double
                        Dim totforecast As Double
                        Dim colRow As String

                        For Each riga As DataRow In f
                            ' COL is converted the same way as the activity dates, so several COL
                            ' values that fall in the same cell for this schedmode share one key.
                            colRow = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(riga("COL")), schedmode)

                            ' A null TOT_ORE sets the column to zero occupation. A non-null
                            ' TOT_ORE counts only when TOT_FORECAST is present and above zero, so
                            ' a row with zero forecast is skipped and never divides by zero.
                            If (Not IsDBNull(riga("TOT_ORE"))) Then
                                If (Not IsDBNull(riga("TOT_FORECAST")) AndAlso Convert.ToDouble(riga("TOT_FORECAST")) > 0) Then
                                    totore = Convert.ToDouble(riga("TOT_ORE"))
                                    totforecast = Convert.ToDouble(riga("TOT_FORECAST"))
                                    ' The first row for a column stores the ratio and the raw pair
                                    ' [hours, forecast]. Later rows in the same column add to the
                                    ' pair and recompute the ratio from the sums, not by averaging
                                    ' ratios. For rows 4/8 then 6/12, the pair becomes [10, 20]
                                    ' and Occupation is 0.5.
                                    If Not obj.Occupation.ContainsKey(colRow) Then
                                        obj.Occupation.Add(colRow, totore / totforecast)
                                        obj.TotForecast.Add(colRow, New List(Of Double) From {totore, totforecast})
                                    Else
                                        obj.TotForecast(colRow)(0) += totore
                                        obj.TotForecast(colRow)(1) += totforecast
                                        obj.Occupation(colRow) = obj.TotForecast(colRow)(0) / obj.TotForecast(colRow)(1)
                                    End If
                                End If
                            Else
                                ' Add, not an assignment, so this line expects no earlier entry
                                ' for colRow on this activity.
                                obj.Occupation.Add(colRow, 0R)
                            End If

                        Next
                    End If
                    toReturn.Add(obj)
                End If
            Next
            ' Both tables are disposed only inside this branch; when either is Nothing, nothing is
            ' disposed.
            dt.Dispose()
            dt2.Dispose()
        End If
        Return toReturn
    End Function

    ''' <summary>
    ''' Ritorno tutte le risorse da visualizzare in griglia
    ''' </summary>
    ''' <param name="startTimeId">id temporale da cui partire per vsiualizzare le card</param>
    ''' <param name="endTimeId">id temporale da cui giungere per visualizzare le card</param>
    ''' <param name="idTechArea">id delal techAreaq corrente</param>
    ''' <returns></returns>
    <WebInvoke(UriTemplate:="/GetResourcesInGrid", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetResourcesInGrid(startTimeId As String, endTimeId As String, idTechArea As String, sort As List(Of String), idProgram As List(Of String), idPlan As List(Of String), idSummary As List(Of String), idTask As List(Of String), schedmode As String, userId As Integer, filterWC As String, filterPG As String) As List(Of ObjGridResource) Implements IWcfSchedulerManager.GetResourcesInGrid
        ' The sort list is packed as in GetActivitiesByID. idProgram, idPlan, idSummary and idTask
        ' are not used in any of the queries here.
        Dim toReturn As New List(Of ObjGridResource)
        Dim dt As DataTable
        Dim commandText As String = "EXEC [GetResources] " + vbCrLf +
            " @sort = '''" + String.Join("''|''", sort.Select(Function(item) SqlText(item))) + "'''," + vbCrLf +
            " @starttimeid = '" + SqlText(startTimeId) + "'," + vbCrLf +
            " @endtimeid = '" + SqlText(endTimeId) + "'," + vbCrLf +
            " @idTechArea = '" + SqlText(idTechArea.ToString) + "'"

        ' Resource occupation per column comes from GetResourcesOccupation, filtered only by the
        ' time range and schedmode; it is matched to resources later by ID_RESOURCE.
        Dim commandText2 As String = "EXEC [GetResourcesOccupation]" + vbCrLf +
            "  @starttimeid = '" + SqlText(startTimeId) + "'," + vbCrLf +
                " @endtimeid =  '" + SqlText(endTimeId) + "'," + vbCrLf +
                " @Ragr = '" + SqlText(schedmode) + "'"
        ' Activity occupation, filtered like GetActivitiesByID, fills the ActivityOccupation lists
        ' of every resource.
        Dim commandText3 As String = "EXEC [GetActivitieOccupation]" + vbCrLf +
                    " @sort = '''" + String.Join("''|''", sort.Select(Function(item) SqlText(item))) + "'''," + vbCrLf +
                    " @starttimeid = '" + SqlText(startTimeId) + "', @endtimeid = '" + SqlText(endTimeId) + "'," + vbCrLf +
                    "@idtechArea = '" + SqlText(idTechArea.ToString) + "'," + vbCrLf +
                    " @iduser = '" + userId.ToString + "'," + vbCrLf +
                    "@Ragr = '" + SqlText(schedmode) + "'," + vbCrLf +
                    " @filterWC = '" + SqlText(filterWC) + "'," + vbCrLf +
                    " @filterPG = '" + SqlText(filterPG) + "'"

        ' dt lists the resources, dt2 holds activity occupation and dt3 holds resource occupation.
        ' All three queries run before any null check.
        dt = Me.MyUtil.getDataTable(CommandType.Text, commandText, "dsRes", "WcfSchedulerManager.svc.vb r233", "", "")
        Dim dt2 As DataTable = Me.MyUtil.getDataTable(CommandType.Text, commandText3, "dsAct", "WcfSchedulerManager.svc.vb r237", "", "")
        Dim dt3 As DataTable = Me.MyUtil.getDataTable(CommandType.Text, commandText2, "ds3", "WcfSchedulerManager.svc.vb r238", "", "")
        Dim dateIdList As List(Of Integer)
        ' Resources are built only when both the resource list and the resource occupation query
        ' succeed; otherwise the result is an empty list. dt2 is checked separately further down.
        If dt IsNot Nothing AndAlso dt3 IsNot Nothing Then

            Dim cmd As String = "EXEC [GetUserFilters]" + vbCrLf +
                         " @idUser = '" + userId.ToString + "'," + vbCrLf +
                         " @idTecharea = '" + SqlText(idTechArea.ToString) + "'"
            ' Only the fourth table of this result set (index 3) is read, and its ID_RESOURCE
            ' values fill dateIdList. The result set must therefore contain at least four tables.
            Dim dsFilters As DataSet = MyUtil.getDataSet(CommandType.Text, cmd, "DSfILTERS", "WcfSchedulerManager.svc.vb r246", "", "")

            dateIdList = New List(Of Integer)
            For Each riga As DataRow In dsFilters.Tables(3).Rows
                dateIdList.Add(riga("ID_RESOURCE"))
            Next

            ' startD and endD below turn the cell keys into integers so that occupation columns
            ' can be range-checked; an empty key becomes 0.
            For rc As Integer = 0 To dt.Rows.Count - 1
                Dim startDate As String = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(dt.Rows(rc).Item("DATA_INIZIO")), schedmode)
                Dim endDate As String = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(dt.Rows(rc).Item("DATA_FINE")), schedmode)
                Dim startD As Integer = If(String.IsNullOrEmpty(startDate), 0, CInt(startDate))
                Dim endD As Integer = If(String.IsNullOrEmpty(endDate), 0, CInt(endDate))

                Dim iconAdd As String = ""
                Dim colRow As String = ""

                ' ISEXTERNAL must parse as an integer or Integer.Parse throws. Values 0, 1 and 2
                ' choose the icon, and any other value leaves iconAdd empty.
                Select Case Integer.Parse(dt.Rows(rc).Item("ISEXTERNAL").ToString)
                    Case 0
                        iconAdd = "icon-user"
                    Case 1
                        iconAdd = "icon-docs"
                    Case 2
                        iconAdd = "icon-layers"
                End Select

                ' Resources whose start or end gives no column key are left out of the result.
                If Not String.IsNullOrEmpty(startDate) AndAlso Not String.IsNullOrEmpty(endDate) Then
                    ' The lock icon is "icon-clock" when the resource's id is in dateIdList, or
                    ' when the list's first entry is 0, which opens every resource; otherwise it
                    ' is "icon-lock". An empty list gives "icon-lock" to every resource. PO_LINE,
                    ' ID_TECHAREA, ID_BUDGETACT and ID_WORKCENTRE must parse as integers.
                    Dim obj As New ObjGridResource(startDate, endDate,
                                             dt.Rows(rc).Item("UNIQUE_CODE").ToString,
                                                      dt.Rows(rc).Item("ID_RESOURCE").ToString, dt.Rows(rc).Item("RESOURCENAME").ToString, "person",
                                                       iconAdd,
                                                       If(dateIdList.Contains(Convert.ToInt32(dt.Rows(rc).Item("ID_RESOURCE"))) OrElse (dateIdList.Count > 0 AndAlso dateIdList(0) = 0), "icon-clock", "icon-lock"),
                                                      dt.Rows(rc).Item("ID_FIRST_DRAW").ToString,
                                                      dt.Rows(rc).Item("PURCHASE_ORDER").ToString, Integer.Parse(dt.Rows(rc).Item("PO_LINE").ToString), dt.Rows(rc).Item("SUPPLIER").ToString,
                                                      Integer.Parse(dt.Rows(rc).Item("ID_TECHAREA").ToString),
                                                      Integer.Parse(dt.Rows(rc).Item("ID_BUDGETACT").ToString),
                                                      Integer.Parse(dt.Rows(rc).Item("ID_WORKCENTRE").ToString))
                    ' dt3 is scanned again for each resource, and the query below compares
                    ' ID_RESOURCE as an Integer field.
                    If dt3.Rows.Count > 0 Then
                        obj.Occupation = New Dictionary(Of String, Double)
                        Dim f As EnumerableRowCollection(Of DataRow) = (From riga In dt3
                                                                        Where riga.Field(Of Integer)("ID_RESOURCE") = Convert.ToInt32(dt.Rows(rc).Item("ID_RESOURCE")))

                        For Each riga As DataRow In f
                            colRow = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(riga("COL")), schedmode)
                            ' Only columns inside the resource's own start and end cells count;
                            ' colRow must be numeric text for Convert.ToInt32. With startD 3 and
                            ' endD 5, rows in column 4 with 0.3 and 0.2 give 0.5, and a row in
                            ' column 6 is dropped.
                            If Convert.ToInt32(colRow) >= startD AndAlso Convert.ToInt32(colRow) <= endD Then
                                If obj.Occupation.ContainsKey(colRow) Then
                                    obj.Occupation(colRow) += Convert.ToDouble(riga("OCCUPATION"))
                                Else
                                    obj.Occupation.Add(colRow, Convert.ToDouble(riga("OCCUPATION")))
                                End If
                            End If
                        Next
                    End If
                    'SOSTITUIRE CON "GetActivitiesByID"
                    If dt2 IsNot Nothing Then
                        ' dt2 is not filtered by resource here, so every resource returned gets
                        ' the same set of activity entries, rebuilt from the whole table each
                        ' time.
                        obj.ActivityOccupation = New List(Of ActivityOccupation)

                        ' Grouping on an anonymous type with a Key property groups by the SORT
                        ' value. Each group is then ordered by COL, so the inner loop visits one
                        ' activity's columns in column order.
                        Dim rowsGroup = dt2.AsEnumerable().GroupBy(Function(row) New With {Key .Sort = row("SORT")}).Select(Function(g) g.OrderBy(Function(row) row("COL")))

                        For Each columnsForRow In rowsGroup
                            Dim activityOcc As ActivityOccupation = New ActivityOccupation()
                            activityOcc.Occupation = New Dictionary(Of String, Decimal)
                            activityOcc.TotForecast = New Dictionary(Of String, List(Of Double))

                            For Each columnsForActivity In columnsForRow
                                ' Unlike the resource occupation above, COL is used as raw text
                                ' here and is not passed through GetIdCellInMode, so these keys
                                ' follow the table's own column ids.
                                colRow = columnsForActivity("COL").ToString

                                ' Every row in the group has the same SORT, so reassigning it on
                                ' each row leaves the value of the group.
                                activityOcc.Sort = columnsForActivity("SORT").ToString

                                ' Same rule as in GetActivitiesByID: a null TOT_ORE gives 0, and a
                                ' missing or non-positive forecast skips the row. Here the ratio
                                ' is Decimal and is computed per row, not summed, so each COL must
                                ' appear once per SORT or Add throws.
                                If (Not IsDBNull(columnsForActivity("TOT_ORE"))) Then
                                    If (Not IsDBNull(columnsForActivity("TOT_FORECAST")) AndAlso Convert.ToDecimal(columnsForActivity("TOT_FORECAST")) > 0) Then
                                        Dim occ As Decimal = Convert.ToDecimal(columnsForActivity("TOT_ORE")) / Convert.ToDecimal(columnsForActivity("TOT_FORECAST"))
                                        activityOcc.Occupation.Add(colRow, occ) 'Assegno occupazione
                                        activityOcc.TotForecast.Add(colRow, New List(Of Double) From {Convert.ToDouble(columnsForActivity("TOT_ORE")), Convert.ToDouble(columnsForActivity("TOT_FORECAST"))}) 'Assegno tot e tot forecast
                                    End If
                                Else
                                    activityOcc.Occupation.Add(colRow, 0)
                                End If

                            Next

                            obj.ActivityOccupation.Add(activityOcc)
                        Next

                    End If

                    toReturn.Add(obj)
                End If
            Next
            ' dt2 and the filters DataSet are not disposed here; only dt and dt3 are.
            dt.Dispose()
            dt3.Dispose()
        End If
        Return toReturn
    End Function
    <WebInvoke(UriTemplate:="/GetResourceByIdForPropertyPanel", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetResourceByIdForPropertyPanel(idRisorsa As Integer, startTimeId As String, endTimeId As String, idTechArea As String, sort As String, schedmode As String, idUser As Integer, filterPG As String, filterWC As String) As ResourcePropPnl Implements IWcfSchedulerManager.GetResourceByIdForPropertyPanel
        ' An empty or missing sort returns Nothing before any query runs.
        If String.IsNullOrEmpty(sort) Then Return Nothing

        Dim commandText As String = "EXEC [GetResourcePropPnlEffort]" + vbCrLf +
            " @starttimeid = '" + SqlText(startTimeId) + "'," + vbCrLf +
            " @endtimeid = '" + SqlText(endTimeId) + "'," + vbCrLf +
            " @IdResource = '" + idRisorsa.ToString() + "'," + vbCrLf +
            " @Sort = '" + SqlText(sort) + "'," + vbCrLf +
            " @IdTecharea = '" + SqlText(idTechArea.ToString) + "'," + vbCrLf +
            " @Ragr = '" + SqlText(schedmode) + "'," + vbCrLf +
            " @user = '" + idUser.ToString + "'," + vbCrLf +
            " @filterWC = '" + SqlText(filterWC) + "'," + vbCrLf +
            " @filterPG = '" + SqlText(filterPG.ToString) + "'"

        Dim o As New ResourcePropPnl
        Dim dt As DataTable
        ' A positive id copies the stored resource field by field into the panel object. Zero or a
        ' negative id, as for a resource not yet saved, fills placeholder values instead: -1 for
        ' ids, empty text, and the current time as the modification date.
        If idRisorsa > 0 Then
            Dim ris As Resource = Classes.Resources.GetResourceByID(idRisorsa)
            o.ANA_RESOURCES___DELETED = ris.ANA_RESOURCES___DELETED
            o.ANA_RESOURCES___ID = ris.ANA_RESOURCES___ID
            o.ANA_RESOURCES___ID_BUDGETACT = ris.ANA_RESOURCES___ID_BUDGETACT
            o.ANA_RESOURCES___ID_ROLE = ris.ANA_RESOURCES___ID_ROLE
            o.ANA_RESOURCES___ID_USER = ris.ANA_RESOURCES___ID_USER
            o.ANA_RESOURCES___ISEXTERNAL = ris.ANA_RESOURCES___ISEXTERNAL
            o.ANA_RESOURCES___MOD_DATE = ris.ANA_RESOURCES___MOD_DATE
            o.ANA_RESOURCES___MOD_USER = ris.ANA_RESOURCES___MOD_USER
            o.ANA_RESOURCES___PO = ris.ANA_RESOURCES___PO
            o.CFG_RES_PO___PURCHASE_ORDER = ris.CFG_RES_PO___PURCHASE_ORDER
            o.CFG_RES_PO___PO_LINE = ris.CFG_RES_PO___PO_LINE
            o.ANA_RESOURCES___RESOURCENAME = ris.ANA_RESOURCES___RESOURCENAME
            o.ANA_RESOURCES___SKILL = ris.ANA_RESOURCES___SKILL
            o.ANA_RESOURCES___SKILL_LEVEL = ris.ANA_RESOURCES___SKILL_LEVEL
            o.ANA_RESOURCES___SUPPLIER = ris.ANA_RESOURCES___SUPPLIER
            o.ANA_RESOURCES___TECHNOLOGY = ris.ANA_RESOURCES___TECHNOLOGY
            o.CFG_RES_WORKCENTRE___ID_WORKCENTRE = ris.CFG_RES_WORKCENTRE___ID_WORKCENTRE
        Else
            o.ANA_RESOURCES___DELETED = False
            o.ANA_RESOURCES___ID = -1
            o.ANA_RESOURCES___ID_BUDGETACT = -1
            o.ANA_RESOURCES___ID_ROLE = "-1"
            o.ANA_RESOURCES___ID_USER = -1
            o.ANA_RESOURCES___ISEXTERNAL = "false"
            o.ANA_RESOURCES___MOD_DATE = Date.Now
            o.ANA_RESOURCES___MOD_USER = ""
            o.ANA_RESOURCES___PO = ""
            o.CFG_RES_PO___PURCHASE_ORDER = ""
            o.CFG_RES_PO___PO_LINE = 0
            o.ANA_RESOURCES___RESOURCENAME = ""
            o.ANA_RESOURCES___SKILL = ""
            o.ANA_RESOURCES___SKILL_LEVEL = ""
            o.ANA_RESOURCES___SUPPLIER = ""
            o.ANA_RESOURCES___TECHNOLOGY = ""
            o.CFG_RES_WORKCENTRE___ID_WORKCENTRE = ""
        End If

        ' When the effort query returns Nothing, Effort is never assigned and the panel comes back
        ' with only the resource fields.
        dt = Me.MyUtil.getDataTable(CommandType.Text, commandText, "ds1", "WcfSchedulerManager.svc.vb r410", "", "")
        If dt IsNot Nothing Then
            o.Effort = New List(Of ResourcePropPnlEffort)

            ' Rows are summed by HOUR for each combination of grid column, work centre, skill,
            ' skill level and technology. COL, ID_WORKCENTRE, SKILL, SKILL_LEVEL and TECHNOLOGY
            ' are read as Integer and HOUR as Decimal, so a null in any of them makes Field throw.
            ' Two rows for the same combination with 3 and 5 hours give one entry of 8.
            Dim listTotEffort = (From r In dt
                                 Group By Col = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(r.Field(Of Integer)("COL")), schedmode),
                                     IdWorkCentre = Convert.ToInt32(r.Field(Of Integer)("ID_WORKCENTRE")),
                                     IdSkill = Convert.ToInt32(r.Field(Of Integer)("SKILL")),
                                     IdSkillLv = Convert.ToInt32(r.Field(Of Integer)("SKILL_LEVEL")),
                                     IdTechnology = Convert.ToInt32(r.Field(Of Integer)("TECHNOLOGY")) Into Hour = Sum(r.Field(Of Decimal)("HOUR"))).ToList()
            ' Each grouped combination becomes one ResourcePropPnlEffort in Effort.
            For Each rt In listTotEffort
                Dim effort As New ResourcePropPnlEffort
                effort.IdWorkCentre = Convert.ToInt32(rt.IdWorkCentre)
                effort.Col = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(rt.Col), schedmode)
                effort.Hour = Convert.ToDecimal(rt.Hour)
                effort.IdSkill = Convert.ToInt32(rt.IdSkill)
                effort.IdSkillLv = Convert.ToInt32(rt.IdSkillLv)
                effort.IdTechnology = Convert.ToInt32(rt.IdTechnology)
                o.Effort.Add(effort)
            Next
            dt.Dispose()
        End If

        Return o
    End Function

    ''' <summary>
    ''' Ritorna il carico lavoro delle diverse attività figlie. E' un ritorno personalizzato in base alle figlie EAC
    ''' </summary>
    ''' <param name="startTimeId">id temporale da cui partire per vsiualizzare le card</param>
    ''' <param name="endTimeId">id temporale da cui giungere per visualizzare le card</param>
    ''' <param name="idTechArea">id della techAreaq corrente</param>
    ''' <param name="sort">ripat per attività </param>
    ''' <returns></returns>
    <WebInvoke(UriTemplate:="/GetWorkLoadActivityProperties", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetWorkLoadActivityProperties(startTimeId As String, endTimeId As String, idTechArea As String, sort As String, schedmode As String, user As Integer, filterPG As String, filterWC As String) As List(Of WorkLoadActivityProperties) Implements IWcfSchedulerManager.GetWorkLoadActivityProperties
        Dim commandText As String = "EXEC[GetWorkLoadActivityProperties]" + vbCrLf +
            " @Sort = '" & SqlText(sort) & "'," + vbCrLf +
            " @starttimeid = '" + SqlText(startTimeId) + "'," + vbCrLf +
            " @endtimeid = '" + SqlText(endTimeId) + "'," + vbCrLf +
            " @IdTechArea = '" + SqlText(idTechArea.ToString) + "'," + vbCrLf +
            " @Ragr = '" + SqlText(schedmode) + "'," + vbCrLf +
            " @user = '" + user.ToString + "'," + vbCrLf +
            " @filterWC = '" + SqlText(filterWC) + "'," + vbCrLf +
            " @filterPG = '" + SqlText(filterPG) + "'"
        Dim listReturn As New List(Of WorkLoadActivityProperties)
        ' The LINQ below reads dt directly, so this method expects the query to return a table.
        Dim dt As DataTable = Me.MyUtil.getDataTable(CommandType.Text, commandText, "dtWkl", "WcfSchedulerManager.svc.vb r448", "", "")
        ' One entry per distinct work centre id, description and code. ID_WORKCENTRE is read as
        ' Integer and DESCRIPTION and CODE as String.
        Dim lst = (From r In dt Group r By Id = r.Field(Of Integer)("ID_WORKCENTRE"), Description = r.Field(Of String)("DESCRIPTION"), Code = r.Field(Of String)("CODE") Into Group).Distinct().ToList()

        For Each riga In lst
            Dim obj As New WorkLoadActivityProperties
            obj.WorkCentreId = riga.Id
            obj.WorkCentreCode = riga.Code
            obj.WorkCentreDescription = riga.Description
            'Forecasts
            obj.TechSkillSkillLv = New List(Of TechSkillSkillLv)
            ' DataTable.Select with a numeric filter picks this work centre's rows; the skill and
            ' forecast grouping below runs only on them.
            Dim rows As DataRow() = dt.Select("ID_WORKCENTRE = " + obj.WorkCentreId.ToString)
            ' Each distinct skill, skill level and technology, together with its descriptions,
            ' becomes one TechSkillSkillLv under the work centre.
            Dim listTechSkillTmp = (From p In rows Group By SkillId = p.Field(Of Integer)("ID_SKILL"), SkillDescription = p.Field(Of String)("SKILL_DESCRIPTION"), SkillLevelId = p.Field(Of Integer)("ID_SKILL_LEVEL"), SkillLevelDescription = p.Field(Of String)("SKILL_LEVEL_DESCRIPTION"), TechnologyId = p.Field(Of Integer)("ID_TECHNOLOGY"), TechnologyDescription = p.Field(Of String)("TECHNOLOGY_DESCRIPTION") Into Group).ToList()
            For Each rt In listTechSkillTmp
                Dim skillSkilllv As New TechSkillSkillLv
                skillSkilllv.SkillDescription = rt.SkillDescription
                skillSkilllv.SkillId = rt.SkillId
                skillSkilllv.SkillLevelDescription = rt.SkillLevelDescription
                skillSkilllv.SkillLevelId = rt.SkillLevelId
                skillSkilllv.TechnologyDescription = rt.TechnologyDescription
                skillSkilllv.TechnologyId = rt.TechnologyId
                ' For one skill, level and technology combination, rows are grouped by grid cell,
                ' and the three forecast columns are summed as nullable decimals, so a null in one
                ' row does not make a Field read throw.
                Dim listForecast = (From r As DataRow In rows Where r.Field(Of Integer)("ID_SKILL") = skillSkilllv.SkillId AndAlso r.Field(Of Integer)("ID_SKILL_LEVEL") = skillSkilllv.SkillLevelId AndAlso r.Field(Of Integer)("ID_TECHNOLOGY") = skillSkilllv.TechnologyId Group By Col = GeneralFunctions.GetIdCellInMode(GeneralFunctions.GetDateFromID(r.Field(Of Integer)("COL")), schedmode) Into RequestForecast = Sum(r.Field(Of Nullable(Of Decimal))("REQUEST_FORECAST")), AllocatedForecast = Sum(r.Field(Of Nullable(Of Decimal))("ALLOCATED_FORECAST")), RemainingForecast = Sum(r.Field(Of Nullable(Of Decimal))("REMAINING_FORECAST"))).ToList()

                skillSkilllv.Forecast = New List(Of Forecast)
                For Each rt2 In listForecast
                    Dim f As New Forecast
                    ' If(x, 0) turns a Nothing sum into zero, so every Forecast carries numeric
                    ' values.
                    f.AllocatedForecast = If(rt2.AllocatedForecast, 0)
                    f.Col = rt2.Col.ToString
                    f.RemainingForecast = If(rt2.RemainingForecast, 0)
                    f.RequestForecast = If(rt2.RequestForecast, 0)
                    skillSkilllv.Forecast.Add(f)
                Next
                obj.TechSkillSkillLv.Add(skillSkilllv)
            Next

            listReturn.Add(obj)
        Next

        dt.Dispose()

        Return listReturn
    End Function
    <WebInvoke(UriTemplate:="/GetActivityChildrenOccupation", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetActivityChildrenOccupation(startTimeId As String, endTimeId As String, idTechArea As String, sort As String, user As Integer, schedmode As String, filterPG As String, filterWC As String) As List(Of WorkLoadActivityInfo) Implements IWcfSchedulerManager.GetActivityChildrenOccupation
        ' An empty sort returns Nothing rather than an empty list.
        If String.IsNullOrEmpty(sort) Then Return Nothing

        Dim commandText As String = "EXEC" + vbTab + "[GetActivityChildrenOccupation]" +
                    " @sort = '" + SqlText(sort) + "'," +
                    " @starttimeid = '" + SqlText(startTimeId) + "'," +
                    " @endtimeid = '" + SqlText(endTimeId) + "'," +
                    " @idTechArea = '" + SqlText(idTechArea.ToString) + "'," +
                    " @iduser = '" + user.ToString + "'," +
                    " @filterWC = '" + SqlText(filterWC.ToString) + "'," +
                    " @filterPG = '" + SqlText(filterPG.ToString) + "'"
        Dim dt As DataTable = Me.MyUtil.getDataTable(CommandType.Text, commandText, "dsActCh", "WcfSchedulerManager.svc.vb r541", "", "")
        Dim toReturn As New List(Of WorkLoadActivityInfo)
        ' One WorkLoadActivityInfo per distinct SORT. Later rows with the same SORT add to its
        ' Columns text and its Hour total.
        For Each rc As DataRow In dt.Rows
            ' The lookup is a linear scan of toReturn for each row, and Single on the update lines
            ' relies on this branch never adding two entries with the same SORT.
            If toReturn.Where(Function(x) x.UniqueId = rc("SORT").ToString).Count = 0 Then
                toReturn.Add(New WorkLoadActivityInfo(rc("SORT").ToString, rc("TIME_ID") + "$" + rc("HOUR").ToString + "|", rc("DESCRIPTION").ToString, Convert.ToDecimal(rc("HOUR"))))
            Else
                ' Columns grows by one TIME_ID, "$", HOUR, "|" segment per row, in row order. For
                ' two rows of one SORT with hours 2.5 and 1.5, Columns holds two segments and Hour
                ' becomes 4.0.
                toReturn.Where(Function(x) x.UniqueId = rc("SORT").ToString).Single.Columns += rc("TIME_ID") + "$" + rc("HOUR").ToString + "|"
                toReturn.Where(Function(x) x.UniqueId = rc("SORT").ToString).Single.Hour += Convert.ToDecimal(rc("HOUR"))

            End If

        Next

        Return toReturn
    End Function


    <WebInvoke(UriTemplate:="/SaveResourceInGrid", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function SaveResourceInGrid(sort As String, startTimeId As Integer, endTimeId As Integer, idResource As Integer, idUnique As String, idTechArea As Integer, idMainProgram As String, idProgram As String, idPlan As String, idSummary As String, idTask As String, idWorkcentre As Integer, idBudgetAct As Integer, po As String, poLine As Integer, supplier As String, time As Double, userId As Integer, chiaveRec As Integer, operazione As Integer, deleted As Boolean, idTechnology As Nullable(Of Integer), idSkill As Nullable(Of Integer), idSkillLevel As Nullable(Of Integer), wR As WorkLoadResourceRequest, schedMode As String, effortMode As String, availableDays As String, availableHours As String) As ObjGridResource Implements IWcfSchedulerManager.SaveResourceInGrid
        'EVALUATE ACTION  ( TIME_EFFOF CHANGE,NEW,DELETE,MOVE,RESIZE)
        Dim action As String = ""

        ' Checks run in this order, so a positive time wins even when deleted is True. With time 0
        ' and deleted False: chiaveRec 0 gives NEW, a positive chiaveRec gives MOVE, a negative
        ' chiaveRec with operazione not 0 gives RESIZE, and a negative chiaveRec with operazione 0
        ' leaves action empty.
        If time > 0 Then
            action = "EFFORTCHANGE"
        ElseIf deleted = True Then
            action = "DELETE"
        ElseIf time <= 0 Then
            If chiaveRec = 0 Then
                action = "NEW"
            ElseIf chiaveRec > 0 Then
                action = "MOVE"
            ElseIf operazione <> 0 Then
                action = "RESIZE"
            End If
        End If


        ' Only NEW and DELETE issue a command. For every other action value, the method goes
        ' straight to re-reading the resource row.
        Select Case action
            Case "NEW"
                ' Text values pass through SqlText, integers go in as their text form, and deleted
                ' becomes "1" or "0". A Nullable(Of Integer) with no value gives an empty string
                ' from ToString, so idTechnology, idSkill and idSkillLevel reach the procedure as
                ' ''.
                Dim commandText As String = "EXEC" + vbTab + "[dbo].[SaveSchedule]@start = '" + startTimeId.ToString + "',@end = '" + endTimeId.ToString + "',@schedMode = '" + SqlText(schedMode) + "',@effortMode = '" + SqlText(effortMode) + "',@availableDays = '" + SqlText(availableDays) + "',@availableHours = '" + SqlText(availableHours) + "',@time = '" + time.ToString + "',@sort = '" + SqlText(sort) + "',@idResource = '" + idResource.ToString + "',@idUnique = '" + SqlText(idUnique.ToString) + "',@idTechArea = '" + idTechArea.ToString + "',@idMainProgram = '" + SqlText(idMainProgram) + "',@idProgram = '" + SqlText(idProgram) + "',@idPlan = '" + SqlText(idPlan) + "',@idSummary = '" + SqlText(idSummary) + "',@idTask = '" + SqlText(idTask) + "',@idWorkcentre = '" + idWorkcentre.ToString + "',@idBudgetAct = '" + idBudgetAct.ToString + "',@po = '" + SqlText(po.ToString) + "',@poLine = '" + poLine.ToString + "',@supplier = '" + SqlText(supplier.ToString) + "',@userId = '" + userId.ToString + "',@chiaveRec = '" + chiaveRec.ToString + "',@deleted = '" & IIf(deleted, "1", "0") & "'," &
                    "@idTechnology = '" & idTechnology.ToString + "'," &
                    "@idSkill = '" & idSkill.ToString + "'," &
                    "@idSkillLevel = '" & idSkillLevel.ToString + "'"

                Me.MyUtil.ExecuteSQLCommand(commandText, "WcfSchedulerManager.svc.vb", "", CommandType.Text, "")
            Case "DELETE"

                ' Removes the schedule row identified by chiaveRec; the other arguments are not
                ' sent.
                Dim commandText As String = "EXEC [dbo].[DeleteSchedule] @id = '" + chiaveRec.ToString + "'"
                Me.MyUtil.ExecuteSQLCommand(commandText, "WcfSchedulerManager.svc.vb", "", CommandType.Text, "")
        End Select
        ' The grid row is rebuilt with the same query as GetResourcesInGrid, using just this sort,
        ' empty filters and the integer time ids as text. The entry whose Id equals idResource as
        ' text is returned, or Nothing if the resource falls outside the range or is not found.
        Return GetResourcesInGrid(startTimeId, endTimeId, idTechArea, New List(Of String) From {sort}, Nothing, Nothing, Nothing, Nothing, schedMode, userId, "", "").FirstOrDefault(Function(r) r.Id = idResource.ToString)
    End Function

    <WebInvoke(UriTemplate:="/GetJsConversions", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetJsConversions() As String Implements IWcfSchedulerManager.GetJsConversions
        ' ORDER BY keeps the FROM_MODE and TO_MODE order stable, so the JSON text comes out in the
        ' same order on every call.
        Dim commandText As String = "SELECT * FROM CFG_SCHEDMODES_CONVERT ORDER BY FROM_MODE, TO_MODE"
        Dim dt As DataTable = Me.MyUtil.getDataTable(CommandType.Text, commandText, "dsActCh", "WcfSchedulerManager.svc.vb r554", "", "")
        Dim js As System.Web.Script.Serialization.JavaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim res As New Dictionary(Of String, Dictionary(Of String, String))
        For Each row As DataRow In dt.Rows
            ' Builds a two-level map from FROM_MODE to TO_MODE to JS_MULTIPLIER. Each FROM_MODE
            ' and TO_MODE pair must be unique, because Dictionary.Add throws on a repeated key.
            If Not res.ContainsKey(row("FROM_MODE")) Then
                res.Add(row("FROM_MODE"), New Dictionary(Of String, String))
            End If
            res(row("FROM_MODE")).Add(row("TO_MODE"), row("JS_MULTIPLIER"))
        Next

        ' The map is serialized to JSON text here, and that text is then returned as a string
        ' value inside the wrapped JSON response.
        Return js.Serialize(res)

    End Function

    <WebInvoke(UriTemplate:="/GetJsFunctions", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetJsFunctions(ByVal schedMode As String) As List(Of String) Implements IWcfSchedulerManager.GetJsFunctions
        'restituisce la stringa del metodo JS per costruire l'header delle griglie
        Dim R_New As DataTable = Me.MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CFG_SCHEDMODES WHERE CODICE = '" & SqlText(schedMode) & "'", "dsActCh", "WcfSchedulerManager.svc.vb r587", "", "")
        Dim r As New List(Of String)
        ' At least one CFG_SCHEDMODES row must match schedMode, or Rows(0) throws. The list always
        ' holds three entries in this fixed order: header row, grid row, property panel cell.
        r.Add(R_New.Rows(0).Item("JS_HEADERROW").ToString)
        r.Add(R_New.Rows(0).Item("JS_GRIDROW").ToString)
        r.Add(R_New.Rows(0).Item("JS_PROPPANELCELL").ToString)
        Return r

    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted T-SQL literal: a'b becomes
    ''' a''b. Nothing is returned as Nothing, and when that is joined with + into the command text
    ''' it adds nothing, leaving an empty literal.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

End Class
