Imports System.Runtime.Serialization

Namespace Classes
    Public Class Resources
        Public Enum TypeResource
            All = 0
            Internal = 1
            External = 2
            PO = 3
        End Enum

        Public Shared resourceTable As String = "(ANA_RESOURCES INNER JOIN CFG_RES_TECHAREA ON ANA_RESOURCES.ID = CFG_RES_TECHAREA.ID_RESOURCE) 
                                        LEFT JOIN CFG_RES_WORKCENTRE ON ANA_RESOURCES.ID = CFG_RES_WORKCENTRE.ID_RESOURCE 
                                        LEFT JOIN ANA_WORKCENTRES ON CFG_RES_WORKCENTRE.ID_WORKCENTRE = ANA_WORKCENTRES.ID
                                        LEFT JOIN TAB_ROLE ON ANA_RESOURCES.ID_ROLE = TAB_ROLE.ID
                                        LEFT JOIN ANA_SKILL ON ANA_RESOURCES.SKILL = ANA_SKILL.ID
                                        LEFT JOIN ANA_SKILL_LEVEL ON ANA_RESOURCES.SKILL_LEVEL = ANA_SKILL_LEVEL.ID
                                        LEFT JOIN ANA_TECHNOLOGY ON ANA_RESOURCES.TECHNOLOGY = ANA_TECHNOLOGY.ID
                                        LEFT JOIN ANA_RESOURCE_TYPE ON ANA_RESOURCES.ISEXTERNAL = ANA_RESOURCE_TYPE.ID"

        Public Shared MyUtil As New General.General
        Public Shared GridSettings As New General.ParamGriglie

        Public Shared Function GetResources(typeRes As TypeResource, pageNumber As Integer, pageSize As Integer, filter As String, orderBy As String, userId As Integer, userTechArea As Integer, Optional getListPO As Boolean = False) As Resource()
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData

            Select Case typeRes
                Case TypeResource.Internal
                    filter = filter & " AND ISEXTERNAL=0"
                Case TypeResource.External
                    filter = filter & " AND ISEXTERNAL=1"
                Case TypeResource.PO
                    filter = filter & " AND ISEXTERNAL=2"
                Case TypeResource.All
                    filter = filter & " AND ANA_RESOURCES.DELETED = 0"
                Case Else
                    filter = filter & ""
            End Select

            'Verifica se l'utente ha settato dei filtri, in quel caso filtro le risorse di quelle di TeamGroup che appartengono ad attività NON filtrate
            Dim queryUF As String = "EXEC [GetUserFilters] @idUser = '" & userId.ToString & "', @idTecharea = '" & userTechArea & "'"
            ' Runs the GetUserFilters procedure for this user and tech area, then reads only the
            ' fourth result table (index 3) of the returned DataSet and collects its ID_RESOURCE
            ' values.
            Dim dsUF As DataSet = MyUtil.getDataSet(CommandType.Text, queryUF, "dsUF", "Resources.vb r73", "", "")
            ' Holds the resource ids the user's filters allow; it decides below whether the query
            ' is restricted by resource id.
            Dim idResourceList As New List(Of Integer)
            For Each drUF As DataRow In dsUF.Tables(3).Rows
                idResourceList.Add(CInt(drUF("ID_RESOURCE")))
            Next
            ' A first id of 0 means the resource list is not restricted. Otherwise the ids become
            ' an IN list, for example 5 and 7 give "ANA_RESOURCES.ID IN (5,7)". An empty list
            ' gives "IN (NULL)", which matches no row, so the call returns an empty array.
            If Not (idResourceList.Count > 0 AndAlso idResourceList(0) = 0) Then
                filter = filter & " AND ANA_RESOURCES.ID IN (" & If(idResourceList.Count > 0, String.Join(",", idResourceList), "NULL") & ") "
            End If

            ' Each added condition starts with " AND", so an empty caller filter would leave the
            ' WHERE clause starting with AND. For example, "" with Internal becomes " AND
            ' ISEXTERNAL=0" and then "1=1  AND ISEXTERNAL=0".
            If filter.Trim.ToLower.StartsWith("and ") Then
                filter = "1=1 " & filter
            End If

            ' Counts the joined rows that match the full filter before paging. The total is copied
            ' into every returned item's Max, so the caller can size its pager from any one row.
            Dim cnt As Integer = MyUtil.QueryScalar(CommandType.Text, "SELECT COUNT(*) FROM " & resourceTable & " WHERE " & filter, "max", "", "")

            Dim whereRowNumber As String = "1=1"
            ' pageNumber is zero-based. Page 2 with size 10 gives ROWNUM BETWEEN 21 AND 30. A
            ' pageSize of 0 or less adds no window, so every matching row is returned.
            If pageSize > 0 Then
                whereRowNumber = whereRowNumber & " AND ROWNUM BETWEEN " & ((pageNumber * pageSize) + 1).ToString() & " AND " & ((pageNumber + 1) * pageSize).ToString()
            End If

            ' Puts "ORDER BY" in front of a bare column list so callers may pass either form. An
            ' empty orderBy falls back to ORDER BY ROWNUM on the next branch.
            If orderBy <> "" Then
                If Not orderBy.ToUpper.Trim.StartsWith("ORDER BY") Then
                    orderBy = " ORDER BY " & orderBy
                End If
            End If
            If orderBy <> "" Then
                whereRowNumber = whereRowNumber & " " & orderBy
            Else
                whereRowNumber = whereRowNumber & " ORDER BY ROWNUM"
            End If

            ' The grid query uses the joined resource source, adding CFG_RES_PO and ANA_BUDGETACT
            ' only when getListPO is set. The PO join matches on resource, tech area and
            ' workcentre together, and the six PO columns are added to the select list only in
            ' that case. Lookup columns come back as "id;#description" strings, for example a role
            ' id 4 becomes "4;#" followed by its description.
            Dim Sql As String = GeneralFunctions.GetQueryForGrid("ANA_RESOURCES.RESOURCENAME", resourceTable &
                                                                 If(getListPO, " LEFT JOIN CFG_RES_PO ON ANA_RESOURCES.ID = CFG_RES_PO.ID_RESOURCE AND CFG_RES_TECHAREA.ID_TECHAREA = CFG_RES_PO.ID_TECHAREA AND CFG_RES_WORKCENTRE.ID_WORKCENTRE = CFG_RES_PO.ID_WORKCENTRE
                                   LEFT JOIN ANA_BUDGETACT ON ANA_BUDGETACT.ID= CFG_RES_PO.ID_BUDGETACT ", ""),
                                   filter, orderBy,
                                   "ANA_RESOURCES.ID AS CODICE, ANA_RESOURCES.DELETED AS ELIMINATO, ANA_RESOURCES.RESOURCENAME AS DESCDIP, ISNULL(ANA_RESOURCES.ID_USER, 0) AS UTENTE_ASSOC, ANA_RESOURCES.ID, ANA_RESOURCES.RES_ID, ANA_RESOURCES.RES_REG, ANA_RESOURCES.RESOURCENAME, CAST(ANA_RESOURCES.ISEXTERNAL AS VARCHAR) + ';#' + COALESCE(ANA_RESOURCE_TYPE.DESCRIPTION, '') AS [ISEXTERNAL], ANA_RESOURCES.ID_USER, 
                                    CAST(ANA_RESOURCES.ID_ROLE AS VARCHAR) + ';#' + TAB_ROLE.DESCRIPTION AS ID_ROLE, ANA_RESOURCES.ID_BUDGETACT, ANA_RESOURCES.PO, ANA_RESOURCES.SUPPLIER, 
                                    CAST(COALESCE(ANA_RESOURCES.SKILL, '') AS VARCHAR) + ';#' + COALESCE(ANA_SKILL.DESCRIPTION, '') AS [SKILL], 
                                    CAST(COALESCE(ANA_RESOURCES.SKILL_LEVEL, '') AS VARCHAR) + ';#' + COALESCE(ANA_SKILL_LEVEL.DESCRIPTION, '') AS [SKILL_LEVEL], 
                                    CAST(COALESCE(ANA_RESOURCES.TECHNOLOGY, '') AS VARCHAR) + ';#' + COALESCE(ANA_TECHNOLOGY.DESCRIPTION, '') AS TECHNOLOGY, 
                                    ANA_RESOURCES.EMPLOYMENT_DATE, ANA_RESOURCES.DISMISSAL_DATE, ANA_RESOURCES.MOD_DATE, ANA_RESOURCES.MOD_USER, ANA_RESOURCES.DELETED,
                                    CAST(COALESCE(CFG_RES_WORKCENTRE.ID_WORKCENTRE, '') AS VARCHAR) + ';#' + COALESCE(ANA_WORKCENTRES.DESCRIPTION, '') AS [ID_WORKCENTRE], CFG_RES_TECHAREA.ID_TECHAREA" & If(getListPO,
                                   ", CFG_RES_PO.PURCHASE_ORDER AS [PURCHASE_ORDER], CFG_RES_PO.PO_LINE AS [PO_LINE], CFG_RES_PO.ID_TECHAREA AS [ID_TECHAREA_PO], CFG_RES_PO.ID_WORKCENTRE AS [ID_WORKCENTRE_PO], CFG_RES_PO.ID_BUDGETACT AS [ID_BUDGETACT_PO], ANA_BUDGETACT.CODE as [CODE_BUDGETACT_PO]",
                                   ""),
                                   "ANA_RESOURCES.ID")

            ' whereRowNumber is joined to the grid text with no separator. The paging condition
            ' and ordering therefore follow directly after whatever text GetQueryForGrid returns.
            Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, Sql & whereRowNumber, "dtRes", "Resources.vb r110", "", "")

            ' The upper bound is Rows.Count - 1, so no rows give a zero-length array rather than
            ' Nothing.
            Dim res(dt.Rows.Count - 1) As Resource
            For i As Integer = 0 To dt.Rows.Count - 1
                res(i) = GetResourceFromDatarow(dt.Rows(i))
                res(i).Max = cnt
            Next

            Return res
        End Function

        ''' <summary>
        ''' Returns resources that are not deleted and have no CFG_RES_TEAMGROUP row. The LEFT JOIN
        ''' plus "ID_RESOURCE IS NULL" keeps only resources missing from that table. Paging and
        ''' ordering work as in GetResources, but there is no type or user filtering.
        ''' </summary>
        Public Shared Function GetSharedResources(pageNumber As Integer, pageSize As Integer, filter As String, orderBy As String) As Resource()
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData

            ' An empty filter becomes "1=1" so the appended AND conditions stay valid. The
            ' StartsWith check below then only fires when a caller passes a filter that itself
            ' begins with "and".
            If (filter = "") Then
                filter = "1=1"
            End If
            filter = filter & " AND CFG_RES_TEAMGROUP.ID_RESOURCE IS NULL AND ANA_RESOURCES.DELETED = 0 "
            If filter.Trim.ToLower.StartsWith("and ") Then
                filter = "1=1 " & filter
            End If
            Dim tableName = resourceTable &
                            " LEFT JOIN CFG_RES_TEAMGROUP ON ANA_RESOURCES.ID = CFG_RES_TEAMGROUP.ID_RESOURCE"

            ' The count uses the same joined source and filter as the data query, so Max reflects
            ' all non-deleted resources without a team group, not just the page.
            Dim cnt As Integer = MyUtil.QueryScalar(CommandType.Text, "SELECT COUNT(*) FROM " & tableName & " WHERE " & filter, "Resources.vb r163", "", "")

            Dim whereRowNumber As String = "1=1"
            If pageSize > 0 Then
                whereRowNumber = whereRowNumber & " AND ROWNUM BETWEEN " & ((pageNumber * pageSize) + 1).ToString() & " AND " & ((pageNumber + 1) * pageSize).ToString()
            End If

            If orderBy <> "" Then
                If Not orderBy.ToUpper.Trim.StartsWith("ORDER BY") Then
                    orderBy = " ORDER BY " & orderBy
                End If
            End If
            If orderBy <> "" Then
                whereRowNumber = whereRowNumber & " " & orderBy
            Else
                whereRowNumber = whereRowNumber & " ORDER BY ROWNUM"
            End If

            ' Unlike GetResources, ANA_RESOURCES.ID is passed as the first argument here, and the
            ' PO columns are never added.
            Dim Sql As String = GeneralFunctions.GetQueryForGrid("ANA_RESOURCES.ID", tableName,
                                   filter, orderBy,
                                   "ANA_RESOURCES.ID AS CODICE, ANA_RESOURCES.DELETED AS ELIMINATO, ANA_RESOURCES.RESOURCENAME AS DESCDIP, ISNULL(ANA_RESOURCES.ID_USER, 0) AS UTENTE_ASSOC, ANA_RESOURCES.ID, ANA_RESOURCES.RES_ID, ANA_RESOURCES.RES_REG, ANA_RESOURCES.RESOURCENAME, CAST(ANA_RESOURCES.ISEXTERNAL AS VARCHAR) + ';#' + COALESCE(ANA_RESOURCE_TYPE.DESCRIPTION, '') AS [ISEXTERNAL], ANA_RESOURCES.ID_USER, CAST(ANA_RESOURCES.ID_ROLE AS VARCHAR) + ';#' + TAB_ROLE.DESCRIPTION AS ID_ROLE, ANA_RESOURCES.ID_BUDGETACT, ANA_RESOURCES.PO, ANA_RESOURCES.SUPPLIER, CAST(COALESCE(ANA_RESOURCES.SKILL, '') AS VARCHAR) + ';#' + COALESCE(ANA_SKILL.DESCRIPTION, '') AS [SKILL], CAST(COALESCE(ANA_RESOURCES.SKILL_LEVEL, '') AS VARCHAR) + ';#' + COALESCE(ANA_SKILL_LEVEL.DESCRIPTION, '') AS [SKILL_LEVEL], CAST(COALESCE(ANA_RESOURCES.TECHNOLOGY, '') AS VARCHAR) + ';#' + COALESCE(ANA_TECHNOLOGY.DESCRIPTION, '') AS TECHNOLOGY, ANA_RESOURCES.EMPLOYMENT_DATE, ANA_RESOURCES.DISMISSAL_DATE, ANA_RESOURCES.MOD_DATE, ANA_RESOURCES.MOD_USER, ANA_RESOURCES.DELETED, CFG_RES_TECHAREA.ID_TECHAREA, CAST(COALESCE(CFG_RES_WORKCENTRE.ID_WORKCENTRE, '') AS VARCHAR) + ';#' + COALESCE(ANA_WORKCENTRES.DESCRIPTION, '') AS [ID_WORKCENTRE]",
                                   "ANA_RESOURCES.ID")

            Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, Sql & whereRowNumber, "dtRes", "Resources.vb r189", "", "")

            Dim res(dt.Rows.Count - 1) As Resource
            For i As Integer = 0 To dt.Rows.Count - 1
                res(i) = GetResourceFromDatarow(dt.Rows(i))
                res(i).Max = cnt
            Next

            Return res
        End Function

        ''' <summary>
        ''' Reads from the vCOMM_ANADIPENDENTI view rather than resourceTable and maps only the
        ''' first matching row, returning Nothing when none exists. The view is passed through the
        ''' same mapper, so it must expose CODICE, ELIMINATO, ID_ROLE, UTENTE_ASSOC and DESCDIP.
        ''' </summary>
        Public Shared Function GetResourceByID(id As Integer) As Resource
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData
            Dim whereClause As String = $"WHERE vCOMM_ANADIPENDENTI.CODICE = {id}"

            Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM vCOMM_ANADIPENDENTI " & whereClause, "dtRes", "Resources.vb r221", "", "")
            If dt.Rows.Count > 0 Then
                Return GetResourceFromDatarow(dt.Rows(0))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Only CODICE, ELIMINATO, ID_ROLE, UTENTE_ASSOC and DESCDIP are read from the row; every
        ''' other property gets a fixed value assigned here. A missing column makes dr.Item throw.
        ''' DESCDIP must be a non-null string, because DirectCast does not convert DBNull.
        ''' </summary>
        Private Shared Function GetResourceFromDatarow(dr As DataRow) As Resource
            Dim res As New Resource
            res.ANA_RESOURCES___ID = CInt(dr.Item("CODICE"))
            res.ANA_RESOURCES___DELETED = CBool(dr.Item("ELIMINATO"))
            res.ANA_RESOURCES___ID_BUDGETACT = -1
            ' When ID_ROLE holds DBNull, ToString yields an empty string, so the property is
            ' always assigned for a present column.
            If Not dr.Item("ID_ROLE") Is Nothing Then
                res.ANA_RESOURCES___ID_ROLE = dr.Item("ID_ROLE").ToString
            End If

            ' The grid queries already wrap UTENTE_ASSOC in ISNULL(..., 0); this check matters for
            ' the view path, where a null leaves ANA_RESOURCES___ID_USER at its default.
            If Not IsDBNull(dr.Item("UTENTE_ASSOC")) Then
                res.ANA_RESOURCES___ID_USER = CInt(dr.Item("UTENTE_ASSOC"))
            End If

            res.CFG_RES_WORKCENTRE___ID_WORKCENTRE = CStr(-1)
            res.ANA_RESOURCES___ISEXTERNAL = CStr(0)
            res.ANA_RESOURCES___MOD_DATE = Date.Now
            res.ANA_RESOURCES___MOD_USER = ""
            res.ANA_RESOURCES___PO = ""
            res.CFG_RES_PO___PURCHASE_ORDER = ""
            res.CFG_RES_PO___PO_LINE = -1
            res.ANA_RESOURCES___RESOURCENAME = DirectCast(dr.Item("DESCDIP"), String)
            res.ANA_RESOURCES___SKILL = CStr(-1)
            res.ANA_RESOURCES___SKILL_LEVEL = CStr(-1)
            res.ANA_RESOURCES___SUPPLIER = ""
            res.ANA_RESOURCES___TECHNOLOGY = CStr(-1)
            res.RES_PO = ""
            res.RES_PO_LINE = -1
            res.RES_ID_TECHAREA = 2
            res.RES_ID_BUDGETACT = -1
            res.RES_CODE_BUDGETACT = ""
            res.RES_ID_WORKCENTRE = 33

            ' The dates are relative to the moment of mapping, so each call produces a window of
            ' one year before and one year after the current time.
            res.ANA_RESOURCES___EMPLOYMENT_DATE = Date.Now.AddYears(-1)
            res.ANA_RESOURCES___DISMISSAL_DATE = Date.Now.AddYears(1)

            Return res
        End Function

        ''' <summary>
        ''' Loads the non-deleted CFG_RES_PROGRAM rows for id_res and copies the first returned row
        ''' into a new ResourceDefaultProgram. When there is no row, the object comes back with its
        ''' properties unset rather than Nothing.
        ''' </summary>
        Public Shared Function GetResourceDefaultProgram(id_user As Integer, id_techarea As Integer, id_res As Integer) As ResourceDefaultProgram
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData

            Dim res As New ResourceDefaultProgram()

            Dim dtDefaultProgram As DataTable = MyUtil.getDataTable(CommandType.Text, $"SELECT * FROM CFG_RES_PROGRAM WHERE ID_RESOURCE = {id_res} AND DELETED = 0", "dtRes", "Resources.vb r407", "", "")
            ' Guards against both a Nothing table and an empty one before row 0 is indexed.
            If dtDefaultProgram IsNot Nothing AndAlso dtDefaultProgram.Rows.Count > 0 Then
                res.IdProgram = CInt(dtDefaultProgram.Rows(0)("ID_PROGRAM"))
                res.IdResource = CInt(dtDefaultProgram.Rows(0)("ID_RESOURCE"))
                res.IdWorkcentre = CInt(dtDefaultProgram.Rows(0)("ID_WORKCENTRE"))
                res.Technology = CInt(dtDefaultProgram.Rows(0)("TECHNOLOGY"))
                res.Skill = CInt(dtDefaultProgram.Rows(0)("SKILL"))
                res.SkillLevel = CInt(dtDefaultProgram.Rows(0)("SKILL_LEVEL"))
                ' SORT must be a non-null string for DirectCast. HOURS goes through
                ' Convert.ToDecimal, so any numeric column type is accepted.
                res.Sort = DirectCast(dtDefaultProgram.Rows(0)("SORT"), String)
                res.Hours = Convert.ToDecimal(dtDefaultProgram.Rows(0)("HOURS"))
            End If

            Return res
        End Function
    End Class

End Namespace

''' <summary>
''' A serializable id and text pair. The constructor writes the auto-property backing fields _Id and
''' _Text directly.
''' </summary>
<DataContract()>
Public Class DashResource

    Public Sub New(id As Integer, text As String)
        _Id = id
        _Text = text
    End Sub

    <DataMember()>
    Public Property Id As Integer

    <DataMember()>
    Public Property Text As String

End Class

''' <summary>
''' Serializable occupation data grouped under a Sort value. Occupation holds one decimal per string
''' key, and TotForecast holds a list of doubles per string key.
''' </summary>
<DataContract()>
Public Class ActivityOccupation
    <DataMember()>
    Public Property Sort As String

    <DataMember()>
    Public Property Occupation As Dictionary(Of String, Decimal)

    <DataMember()>
    Public Property TotForecast As Dictionary(Of String, List(Of Double))

End Class

''' <summary>
''' Serializable message record whose property names follow the TABLE___COLUMN pattern used for
''' Resource, here for SYS_MESSAGES. ID and Max are nullable, so they can be sent without a value.
''' </summary>
<DataContract()>
Public Class Message

    <DataMember()>
    Public Property SYS_MESSAGES___ID As Nullable(Of Integer)

    <DataMember()>
    Public Property SYS_MESSAGES___MESSAGE As String

    <DataMember()>
    Public Property SYS_MESSAGES___TYPE As Integer

    <DataMember()>
    Public Property SYS_MESSAGES___ID_USER As Integer

    <DataMember()>
    Public Property SYS_MESSAGES___ID_ITEM As Integer

    <DataMember()>
    Public Property SYS_MESSAGES___MESSAGE_READ As Boolean

    <DataMember()>
    Public Property SYS_MESSAGES___DATE_MESSAGE As DateTime

    <DataMember()>
    Public Property Max As Nullable(Of Integer)

End Class

''' <summary>
''' Serializable grid item placed by start and end time ids on a row id, with display text, a CSS
''' class and two icon values. Every string is set through the constructor into explicit backing
''' fields. Occupation is not set there and stays Nothing until assigned.
''' </summary>
<DataContract()>
Public Class ObjGrid
    Public Sub New(startTimeId As String, endTimeId As String, rowId As String, id As String, text As String, cssClass As String, leftIco As String, rightIco As String)

        m_startTimeId = startTimeId
        m_endTimeId = endTimeId
        m_rowId = rowId
        m_id = id
        m_text = text
        m_cssClass = cssClass
        m_leftIco = leftIco
        m_rightIco = rightIco

    End Sub

    ''' <summary>
    ''' Backing fields for the properties below; the constructor assigns each of the eight fields
    ''' from the parameter of the same name.
    ''' </summary>
    Private m_startTimeId As String
    Private m_endTimeId As String
    Private m_rowId As String
    Private m_id As String
    Private m_text As String
    Private m_cssClass As String
    Private m_leftIco As String
    Private m_rightIco As String

    ''' <summary>
    ''' Not filled by the constructor, unlike the other members.
    ''' </summary>
    <DataMember()>
    Public Property Occupation As Dictionary(Of String, Double)

    <DataMember()>
    Public Property RightIco As String
        Get
            Return m_rightIco
        End Get
        Set(ByVal Value As String)
            m_rightIco = Value
        End Set
    End Property

    <DataMember()>
    Public Property LeftIco As String
        Get
            Return m_leftIco
        End Get
        Set(ByVal Value As String)
            m_leftIco = Value
        End Set
    End Property

    <DataMember()>
    Public Property CssClass As String
        Get
            Return m_cssClass
        End Get
        Set(ByVal Value As String)
            m_cssClass = Value
        End Set
    End Property

    <DataMember()>
    Public Property Text As String
        Get
            Return m_text
        End Get
        Set(ByVal Value As String)
            m_text = Value
        End Set
    End Property

    <DataMember()>
    Public Property Id As String
        Get
            Return m_id
        End Get
        Set(ByVal Value As String)
            m_id = Value
        End Set
    End Property

    <DataMember()>
    Public Property RowId As String
        Get
            Return m_rowId
        End Get
        Set(ByVal Value As String)
            m_rowId = Value
        End Set
    End Property

    <DataMember()>
    Public Property EndTimeId As String
        Get
            Return m_endTimeId
        End Get
        Set(ByVal Value As String)
            m_endTimeId = Value
        End Set
    End Property

    <DataMember()>
    Public Property StartTimeId As String
        Get
            Return m_startTimeId
        End Get
        Set(ByVal Value As String)
            m_startTimeId = Value
        End Set
    End Property


End Class

''' <summary>
''' Grid item for an activity. It passes all eight values to ObjGrid and adds a per-key forecast
''' dictionary.
''' </summary>
<DataContract()>
Public Class ObjGridActivity : Inherits ObjGrid
    Public Sub New(startTimeId As String, endTimeId As String, rowId As String, id As String, text As String, cssClass As String, leftIco As String, rightIco As String)
        MyBase.New(startTimeId, endTimeId, rowId, id, text, cssClass, leftIco, rightIco)
    End Sub

    ''' <summary>
    ''' The initializer gives each constructed instance an empty dictionary, so callers can add keys
    ''' without creating one first.
    ''' </summary>
    <DataMember()>
    Public Property TotForecast As New Dictionary(Of String, List(Of Double))
End Class

''' <summary>
''' Grid item for a resource that adds purchase-order, supplier, budget, tech area and workcentre
''' data to the ObjGrid values.
''' </summary>
<DataContract()>
Public Class ObjGridResource : Inherits ObjGrid
    ''' <summary>
    ''' The constructor takes idTecharea before idBudgetAct and idWorkCentre, but assigns each to
    ''' its matching field, so the assignment order does not affect the values.
    ''' </summary>
    Public Sub New(startTimeId As String, endTimeId As String, rowId As String, id As String, text As String, cssClass As String, leftIco As String, rightIco As String, firstId As String, po As String, poLine As Integer, supplier As String, idTecharea As Integer, idBudgetAct As Integer, idWorkCentre As Integer)
        MyBase.New(startTimeId, endTimeId, rowId, id, text, cssClass, leftIco, rightIco)
        m_firstId = firstId
        m_po = po
        m_poLine = poLine
        m_supplier = supplier
        m_idBudgetAct = idBudgetAct
        m_idWorkCentre = idWorkCentre
        m_idTechArea = idTecharea
    End Sub

    ''' <summary>
    ''' Holds per-activity occupation for the resource. The constructor leaves it Nothing until a
    ''' caller assigns a list.
    ''' </summary>
    <DataMember()>
    Public Property ActivityOccupation As List(Of ActivityOccupation)

    Private m_firstId As String

    <DataMember()>
    Public Property FirstId As String
        Get
            Return m_firstId
        End Get
        Set(ByVal Value As String)
            m_firstId = Value
        End Set
    End Property

    Private m_po As String

    <DataMember()>
    Public Property PO As String
        Get
            Return m_po
        End Get
        Set(ByVal Value As String)
            m_po = Value
        End Set
    End Property

    Private m_poLine As Integer

    <DataMember()>
    Public Property PoLine As Integer
        Get
            Return m_poLine
        End Get
        Set(ByVal Value As Integer)
            m_poLine = Value
        End Set
    End Property

    Private m_supplier As String

    <DataMember()>
    Public Property Supplier As String
        Get
            Return m_supplier
        End Get
        Set(ByVal Value As String)
            m_supplier = Value
        End Set
    End Property

    Private m_idBudgetAct As Integer

    <DataMember()>
    Public Property IdBudgetAct As Integer
        Get
            Return m_idBudgetAct
        End Get
        Set(ByVal Value As Integer)
            m_idBudgetAct = Value
        End Set
    End Property

    Private m_idTechArea As Integer

    <DataMember()>
    Public Property IdTechArea As Integer
        Get
            Return m_idTechArea
        End Get
        Set(ByVal Value As Integer)
            m_idTechArea = Value
        End Set
    End Property

    Private m_idWorkCentre As Integer

    <DataMember()>
    Public Property IdWorkCentre As Integer
        Get
            Return m_idWorkCentre
        End Get
        Set(ByVal Value As Integer)
            m_idWorkCentre = Value
        End Set
    End Property
End Class
