' Stand-in for Microsoft Report Viewer for Web Forms (namespace Microsoft.Reporting.WebForms), which
' is not served here and whose RDLC renderer does not run under Mono. It holds only what
' 005_WcfWsClasses (WcfUtility.getFileDoc) calls. It is a plain renderer: it does not read the RDLC
' layout at ReportPath (its file name becomes the title); Render("PDF") returns a real PDF listing the
' rows of the data sources (column names, then rows); any other format returns the rows as CSV text.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.IO
Imports System.Text

Namespace Global.Microsoft.Reporting.WebForms

    Public Class ReportViewer
        Implements IDisposable
        Public ReadOnly Property LocalReport As New LocalReport

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A named data source of a report: a DataTable.</summary>
    Public Class ReportDataSource
        Public Property Name As String
        Public Property Value As Object

        Public Sub New(name As String, dataSourceValue As Object)
            Me.Name = name
            Value = dataSourceValue
        End Sub
    End Class

    ''' <summary>A warning of a rendering (this renderer reports none).</summary>
    Public Class Warning
    End Class

    Public Class LocalReport
        Public Property ReportPath As String
        Public ReadOnly Property DataSources As New Collection(Of ReportDataSource)

        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String,
                               ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            streams = New String() {}
            warnings = New Warning() {}
            If String.Equals(format, "PDF", StringComparison.OrdinalIgnoreCase) Then
                mimeType = "application/pdf"
                encoding = ""
                fileNameExtension = "pdf"
                Dim title As String = If(String.IsNullOrEmpty(ReportPath), "Report", Path.GetFileNameWithoutExtension(ReportPath))
                Dim lines As New List(Of String) From {title}
                For Each ds In DataSources
                    Dim t = Table(ds)
                    lines.Add("")
                    lines.Add(ds.Name)
                    lines.Add(String.Join(" | ", t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                    For Each r As DataRow In t.Rows
                        lines.Add(String.Join(" | ", r.ItemArray.Select(Function(v) Convert.ToString(v))))
                    Next
                Next
                Return PdfText.Write(lines)
            End If
            mimeType = "text/csv"
            encoding = "utf-8"
            fileNameExtension = "csv"
            Dim sb As New StringBuilder
            For Each ds In DataSources
                Dim t = Table(ds)
                If sb.Length > 0 Then sb.AppendLine()
                sb.AppendLine(String.Join(",", t.Columns.Cast(Of DataColumn).Select(Function(c) Csv(c.ColumnName))))
                For Each r As DataRow In t.Rows
                    sb.AppendLine(String.Join(",", r.ItemArray.Select(Function(v) Csv(Convert.ToString(v)))))
                Next
            Next
            Return New UTF8Encoding(False).GetBytes(sb.ToString())
        End Function

        Private Shared Function Table(ds As ReportDataSource) As DataTable
            If TypeOf ds.Value Is DataTable Then Return DirectCast(ds.Value, DataTable)
            If TypeOf ds.Value Is DataView Then Return DirectCast(ds.Value, DataView).ToTable()
            Throw New NotSupportedException("Data source '" & ds.Name & "': this renderer takes a DataTable")
        End Function

        Private Shared Function Csv(s As String) As String
            If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function
    End Class

End Namespace
