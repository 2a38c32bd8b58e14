' The report factory WcfReportManager calls as WebReportPrint.Reports.Printing. It builds a
' Crystal Reports ReportDocument (stubs/CrystalDecisions stands in for the runtime) from the report's
' definition rows (vCMS_TabReports/vmCMS_TabReports) and the data, ready for Export().
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace Global.WebReportPrint.Reports

    Public Class Printing

        ''' <summary>
        ''' Why the last CreateReportFromDatatable returned Nothing; "" after a success.
        ''' </summary>
        Public Property StateError As String = ""

        ''' <summary>
        ''' Loads the report file named by _FileName (relative to the application folder unless rooted),
        ''' binds data, sets each parameter row's _FieldName to its _DefaultValue, and sets the export so
        ''' that Export() writes fullPath in the given format. Nothing, with StateError, on failure.
        ''' </summary>
        Public Function CreateReportFromDatatable(idReport As String, fullPath As String, data As DataTable, reportParams As DataTable, type As ExportFormatType) As ReportDocument
            Dim report As New ReportDocument
            Try
                StateError = ""
                Dim fileName As String = Convert.ToString(reportParams.Rows(0)("vCMS_TabReports._FileName"))
                report.Load(If(Path.IsPathRooted(fileName), fileName, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)))
                report.SetDataSource(data)
                For Each row As DataRow In reportParams.Rows
                    Dim name As String = Convert.ToString(row("vmCMS_TabReports._FieldName"))
                    If name <> "" Then report.SetParameterValue(name, Convert.ToString(row("vmCMS_TabReports._DefaultValue")))
                Next
                report.ExportOptions.ExportDestinationType = ExportDestinationType.DiskFile
                report.ExportOptions.ExportFormatType = type
                report.ExportOptions.DestinationOptions = New DiskFileDestinationOptions With {.DiskFileName = fullPath}
                Return report
            Catch ex As Exception
                report.Dispose()
                StateError = "Report " & idReport & ": " & ex.Message
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
