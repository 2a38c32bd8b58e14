' Stand-in for CrystalDecisions.Shared, part of the SAP Crystal Reports runtime, which is commercial,
' Windows-only and not served here. It holds only what 001_TalvaVan (WcfReportManager, IWcfReportManager)
' and its report factory WebReportPrint.Reports.Printing use: the export format names and the export
' options that tell ReportDocument.Export (stubs/CrystalDecisions/Engine) where to write which format.
' ExportFormatType is a WCF contract parameter sent as a number, so the names keep the runtime's values.

Namespace Global.CrystalDecisions.Shared

    Public Enum ExportFormatType
        WordForWindows = 3
        Excel = 4
        PortableDocFormat = 5
        HTML32 = 6
        HTML40 = 7
        ExcelRecord = 8
        Text = 9
        TabSeperatedText = 11
        EditableRTF = 12
        Xml = 13
        ExcelWorkbook = 15
    End Enum

    Public Enum ExportDestinationType
        DiskFile = 1
    End Enum

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class ExportOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
        ''' <summary>For DiskFile: a DiskFileDestinationOptions.</summary>
        Public Property DestinationOptions As Object
    End Class

End Namespace
