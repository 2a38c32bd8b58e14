Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports System.IO
Imports TalvaVan.WcfLogin
Imports TalvaVan.WcfUtil
Imports TalvaVan.WcfDatiInLingua
Imports WebReportPrint
Imports General.General
Imports WebReportPrint.Reports
Imports Wcf_WsClasses


''' <summary>
''' Class for the managing of items
''' </summary>
''' <remarks></remarks>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WcfReportManager
    Implements IWcfReportManager

    Dim _version As String = "1.0.C"
    Private loginService As New WcfLogin()
    Dim wcfUt As New WcfUtil()
    Private GridSettings As New General.ParamGriglie
    Private MyUtil As New General.General(GridSettings.DataConn, GridSettings.dbTypeData)
    Private wsUtility As New WcfUtility

    <WebInvoke(UriTemplate:="/getVersion", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Function getVersion() As String Implements IWcfReportManager.getVersion
        Return _version
    End Function

    ''' <summary>
    ''' Comsumo il datatable con multiselect sui filtri impostai, all'interno del campo da filtrare mi aspetto la patch che contine id lingua port e lo slip .....#3#fsd###ITA#....ENG#....
    ''' Genero il file PDF del listino all'interno di un path diviso per numero listino
    ''' </summary>
    ''' <param name="UserSID">per compatibilita con i service</param>
    ''' <param name="idReport">Codice del report</param>
    ''' <param name="path">Path dove salvare il report</param>
    ''' <param name="fileName">Nome del file</param>
    ''' <param name="type">Tipo di file da creare</param>
    ''' <param name="myFilter">Filtro aggiuntivo al datatable di riferimento</param>
    ''' <returns>Path del file pdf generato con ; e base 64 del file da trasferire</returns>
    ''' <remarks>Aggiuntoo i record alla issue #45292</remarks>
    <WebInvoke(UriTemplate:="/GetReportById", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetReportById(ByVal UserSID As String, ByVal idReport As String, ByVal myFilter As String, ByVal path As String, ByVal fileName As String, ByVal type As ExportFormatType) As String Implements IWcfReportManager.GetReportById
        Dim retFile As String
        Dim task As Integer = 0
        Try
            'riempio il datatable con i parametri richiesti dalla report
            Dim WcfLang As New WcfDatiInLingua
            Dim rep As New WebReportPrint.Reports.Printing
            task = 1
            Dim table = WcfLang.GetDatiByFieldsDataSet(UserSID, "REPORT", New List(Of String) From {"vCMS_TabReports._FileName",
                                                                                       "vCMS_TabReports._Title",
                                                                                       "vmCMS_TabReports._ModeParam",
                                                                                       "vmCMS_TabReports._TypeControl",
                                                                                       "vmCMS_TabReports._FieldName",
                                                                                       "vmCMS_TabReports._DefaultValue"},
                                                                                       " AND vCMS_TabReports.CODICE = ''" & Replace(idReport, "'", "''''") & "''", 0, 0, "", False, "").Tables(0)

            'riempio il datatable da passare al report
            'con la stringa che definisce i filtri, e la lista dei campi da prendere come parametri la lista dei campi richiesti dal report
            Dim ptable = WcfLang.GetDatiByFieldsDataSet(UserSID, "REPORT", New List(Of String) From {
                                                           "vCMS_TabReports._Ambito",
                                                           "vCMS_TabReports._Filtro",
                                                           "vmCMS_TabReports._Campo"},
                                                " AND vCMS_TabReports.CODICE = ''" & Replace(idReport, "'", "''''") & "''", 0, 0, "", False, "").Tables(0)

            Dim Lista = From x In ptable
                         Where x.Field(Of String)("vmCMS_TabReports._Campo") <> "" Select x.Field(Of String)("vmCMS_TabReports._Campo")

            Dim table_ = WcfLang.GetDatiByFieldsDataSet(UserSID, ptable.Rows(0)("vCMS_TabReports._Ambito").ToString.Split(";")(0), Lista.ToList(), ptable.Rows(0)("vCMS_TabReports._Filtro").ToString & myFilter, 0, 0, "", False, "").Tables(0)

            Dim table2 As DataTable = table_.Copy()
            task = 2
            table.Dispose()
            ptable.Dispose()
            table_.Dispose()
            WcfLang = Nothing
            rep = Nothing

            retFile = Me.GetReportByIdWithDatatable(UserSID, idReport, myFilter, path, fileName, type, table2)
            ''in caso di errore lo faccio uscire portandomi dietro lo stato da eseguire
        Catch ex As System.Exception
            Me.wcfUt.logError(UserSID, "1", "Generazione Report", "GetReportByIdWithDatatable", ex.Message & ", stato: " & task, "WcfReportManager.svc.vb", "")
            retFile = "ERR " & task.ToString & ": " & ex.Message
        End Try
        Return retFile
    End Function


    ''' <summary>
    ''' Comsumo il datatable con multiselect sui filtri impostai
    ''' Genero il file PDF del listino all'interno di un path diviso per numero listino
    ''' </summary>
    ''' <param name="UserSID">per compatibilita con i service</param>
    ''' <param name="idReport">Codice del report</param>
    ''' <param name="path">Path dove salvare il report</param>
    ''' <param name="fileName">Nome del file</param>
    ''' <param name="dt">Datatable</param>
    ''' <param name="type">Tipo di file da creare</param>
    ''' <param name="myFilter">Filtro aggiuntivo al datatable di riferimento</param>
    ''' <returns>Path del file pdf generato con ; e base 64 del file da trasferire</returns>
    ''' <remarks></remarks>
    <WebInvoke(UriTemplate:="/GetReportByIdWithDatatable", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetReportByIdWithDatatable(ByVal UserSID As String, ByVal idReport As String, ByVal myFilter As String, ByVal path As String, ByVal fileName As String, ByVal type As ExportFormatType, ByVal dt As DataTable) As String Implements IWcfReportManager.GetReportByIdWithDatatable
        Dim retFile As String
        Dim task As Integer = 1
        Try
            Dim rep As New WebReportPrint.Reports.Printing
            Dim WcfLang As New WcfDatiInLingua

            task = 2
            'riempio il datatable con i parametri richiesti dalla report
            Dim table1 = WcfLang.GetDatiByFieldsDataSet(UserSID, "REPORT", New List(Of String) From {"vCMS_TabReports._FileName",
                                                                                       "vCMS_TabReports._Title",
                                                                                       "vmCMS_TabReports._ModeParam",
                                                                                       "vmCMS_TabReports._TypeControl",
                                                                                       "vmCMS_TabReports._FieldName",
                                                                                       "vmCMS_TabReports._DefaultValue"},
                                                                                       " AND vCMS_TabReports.CODICE = ''" & Replace(idReport, "'", "''''") & "''", 0, 0, "", False, "").Tables(0)

            Dim report As CrystalDecisions.CrystalReports.Engine.ReportDocument

            For i As Integer = dt.Columns.Count - 1 To 0 Step -1
                If Not dt.Columns(i).ColumnName.Contains(".") Then dt.Columns.RemoveAt(i)
            Next

            task = 3
            Select Case type
                Case CrystalDecisions.Shared.ExportFormatType.Excel, CrystalDecisions.Shared.ExportFormatType.ExcelRecord, CrystalDecisions.Shared.ExportFormatType.ExcelWorkbook
                    'EXCEL
                    fileName += ".xls"
                Case CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                    'PDF
                    fileName += ".pdf"
                Case CrystalDecisions.Shared.ExportFormatType.Xml
                    'Xml
                    fileName += ".xml"
                Case CrystalDecisions.Shared.ExportFormatType.WordForWindows
                    'Word
                    fileName += ".doc"
                Case CrystalDecisions.Shared.ExportFormatType.EditableRTF
                    'Rich Text
                    fileName += ".rtf"
                Case CrystalDecisions.Shared.ExportFormatType.Text, CrystalDecisions.Shared.ExportFormatType.TabSeperatedText
                    'Testo
                    fileName += ".txt"
                Case CrystalDecisions.Shared.ExportFormatType.HTML40, CrystalDecisions.Shared.ExportFormatType.HTML32
                    'Html
                    fileName += ".html"
            End Select

            'e se non esite la cartella la creo.
            task = 4
            If Not Directory.Exists(path) Then
                Directory.CreateDirectory(path)
            End If

            'creo il report
            report = rep.CreateReportFromDatatable(idReport, path & fileName, dt, table1, type)
            'in caso di errore lo faccio uscire
            If report Is Nothing AndAlso Not String.IsNullOrEmpty(rep.StateError) Then
                Me.wcfUt.logError(UserSID, "1", "Generazione Report", "GetReportByIdWithDatatable", rep.StateError & ", stato: " & task, "WcfReportManager.svc.vb", "")
                retFile = rep.StateError
                Return retFile
            End If

            task = 5
            Dim FullPath = path & fileName
            Dim blobstr As String
            Try
                report.Export()

                task = 6
                'lato client rx il percorso e il blobfile??
                Try
                    Using fstr As New IO.FileStream(FullPath, FileMode.Open)
                        Dim bin((fstr.Length - 1)) As Byte
                        fstr.Read(bin, 0, CType(fstr.Length, Integer))
                        blobstr = Convert.ToBase64String(bin)
                    End Using
                Catch ex As Exception
                    Throw New Exception(ex.Message & " - FILEPATH: " & FullPath)
                End Try
            Finally
                If File.Exists(FullPath) Then File.Delete(FullPath)
                If report IsNot Nothing Then report.Dispose()
            End Try

            table1.Dispose()
            WcfLang = Nothing
            rep = Nothing

            'restitusco il path ed il file in base64 da scaricare in locale ???
            Return (FullPath & ";" & "#" & blobstr)
            ''in caso di errore lo faccio uscire portandomi dietro lo stato da eseguire
        Catch ex As System.Exception
            Me.wcfUt.logError(UserSID, "1", "Generazione Report", "GetReportByIdWithDatatable", ex.Message & ", stato: " & task, "WcfReportManager.svc.vb", "")
            retFile = "ERR " & task.ToString & ": " & ex.Message
        End Try

        Return retFile
    End Function

    ''' <summary>
    ''' Funzione per cancellare file temporanei o non piu volute
    ''' </summary>
    ''' <param name="UserSID"></param>
    ''' <param name="Path">path su wcf del report da cancellare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebInvoke(UriTemplate:="/DeleteReportFile", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteReportFile(ByVal UserSID As String, ByVal Path As String) As String Implements IWcfReportManager.DeleteReportFile
        If loginService.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        File.Delete(Path)
        Return ""
    End Function

End Class
