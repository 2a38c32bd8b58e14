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
        Public ReadOnly Property LocalReport As New LocalReport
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

    ''' <summary>Writes text lines as a PDF 1.4 document: A4 pages of 9 pt Helvetica (WinAnsi).</summary>
    Friend Module PdfText
        Private Const LinesPerPage As Integer = 68, MaxChars As Integer = 120

        Function Write(lines As IEnumerable(Of String)) As Byte()
            Dim enc = Encoding.GetEncoding(1252)
            Dim wrapped As New List(Of String)
            For Each l In lines
                l = If(l, "")
                Do
                    wrapped.Add(l.Substring(0, Math.Min(MaxChars, l.Length)))
                    l = l.Substring(Math.Min(MaxChars, l.Length))
                Loop While l.Length > 0
            Next
            Dim pageCount = Math.Max(1, (wrapped.Count + LinesPerPage - 1) \ LinesPerPage)
            ' objects: 1 catalog, 2 page tree, 3 font, then per page i: 4+2i page, 5+2i content
            Dim objs As New List(Of Byte())
            Dim kids = String.Join(" ", Enumerable.Range(0, pageCount).Select(Function(i) (4 + 2 * i) & " 0 R"))
            objs.Add(enc.GetBytes("<< /Type /Catalog /Pages 2 0 R >>"))
            objs.Add(enc.GetBytes("<< /Type /Pages /Kids [" & kids & "] /Count " & pageCount & " >>"))
            objs.Add(enc.GetBytes("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"))
            For p = 0 To pageCount - 1
                Dim sb As New StringBuilder("BT /F1 9 Tf 11 TL 40 800 Td" & vbLf)
                For Each l In wrapped.Skip(p * LinesPerPage).Take(LinesPerPage)
                    sb.Append("(").Append(l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ")).Append(") Tj T*" & vbLf)
                Next
                sb.Append("ET")
                Dim content = enc.GetBytes(sb.ToString())
                objs.Add(enc.GetBytes("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * p) & " 0 R >>"))
                objs.Add(enc.GetBytes("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf).Concat(content).Concat(enc.GetBytes(vbLf & "endstream")).ToArray())
            Next
            Using ms As New MemoryStream
                Dim put = Sub(s As String) ms.Write(enc.GetBytes(s), 0, enc.GetByteCount(s))
                put("%PDF-1.4" & vbLf & "%" & ChrW(226) & ChrW(227) & ChrW(207) & ChrW(211) & vbLf)
                Dim offsets As New List(Of Long)
                For i = 0 To objs.Count - 1
                    offsets.Add(ms.Position)
                    put((i + 1) & " 0 obj" & vbLf)
                    ms.Write(objs(i), 0, objs(i).Length)
                    put(vbLf & "endobj" & vbLf)
                Next
                Dim xref = ms.Position
                put("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
                For Each o In offsets
                    put(o.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                put("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
                Return ms.ToArray()
            End Using
        End Function
    End Module

End Namespace
