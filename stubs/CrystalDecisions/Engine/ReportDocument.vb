' Stand-in for CrystalDecisions.CrystalReports.Engine, part of the SAP Crystal Reports runtime, which is
' commercial, Windows-only and not served here. It holds only the ReportDocument members that 001_TalvaVan
' (WcfReportManager: Export, Dispose) and its report factory WebReportPrint.Reports.Printing (Load,
' SetDataSource, SetParameterValue, ExportOptions) use. It is a plain renderer: it does not read the .rpt
' layout (the report's file name becomes the title); Export() writes the title, the parameters and the
' bound rows (column names, then rows) to the disk file of ExportOptions in the chosen format: a real PDF
' for PortableDocFormat, CSV for the Excel formats, tab-separated text, HTML, XML, RTF for the Word formats.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Text
Imports CrystalDecisions.Shared

Namespace Global.CrystalDecisions.CrystalReports.Engine

    ''' <summary>
    ''' Load, SetDataSource and SetParameterValue only store a file name, a table and named values,
    ''' and Export builds every format from that stored state, so they must be called before Export.
    ''' Unlike the runtime, nothing is ever read from the report file, and no formulas, groups or
    ''' layout are applied.
    ''' </summary>
    Public Class ReportDocument
        Implements IDisposable

        Private _fileName As String
        Private _data As DataTable
        Private ReadOnly _params As New List(Of KeyValuePair(Of String, Object))

        Public ReadOnly Property ExportOptions As New ExportOptions

        ''' <summary>Takes the report file (only its name is used, as the title).</summary>
        Public Sub Load(filename As String)
            ' Only the path string is kept. The runtime's Load opens and parses the .rpt and
            ' throws when it cannot, whereas here a missing or invalid file goes unnoticed.
            _fileName = filename
        End Sub

        Public Sub SetDataSource(dataTable As DataTable)
            _data = dataTable
        End Sub

        Public Sub SetParameterValue(name As String, val As Object)
            ' Any name is accepted, and a later value replaces an earlier one whatever its case.
            _params.RemoveAll(Function(p) String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase))
            _params.Add(New KeyValuePair(Of String, Object)(name, val))
        End Sub

        ''' <summary>Writes the report to ExportOptions' disk file in ExportOptions' format.</summary>
        Public Sub Export()
            Dim dest = TryCast(ExportOptions.DestinationOptions, DiskFileDestinationOptions)
            If ExportOptions.ExportDestinationType <> ExportDestinationType.DiskFile OrElse dest Is Nothing OrElse String.IsNullOrEmpty(dest.DiskFileName) Then
                Throw New InvalidOperationException("Export needs ExportDestinationType DiskFile and a DiskFileDestinationOptions with DiskFileName")
            End If
            Dim title = If(String.IsNullOrEmpty(_fileName), "Report", Path.GetFileNameWithoutExtension(_fileName))
            Dim cols = If(_data Is Nothing, New String() {}, _data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
            Dim rows = If(_data Is Nothing, New List(Of String()), _data.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray.Select(Function(v) Convert.ToString(v)).ToArray()).ToList())
            Dim params = _params.Select(Function(p) p.Key & " = " & Convert.ToString(p.Value)).ToList()
            Dim utf8 As New UTF8Encoding(False)
            Dim file = dest.DiskFileName

            Select Case ExportOptions.ExportFormatType
                Case ExportFormatType.PortableDocFormat
                    IO.File.WriteAllBytes(file, PdfText.Write(Lines(title, params, cols, rows)))
                Case ExportFormatType.Excel, ExportFormatType.ExcelRecord, ExportFormatType.ExcelWorkbook
                    IO.File.WriteAllText(file, String.Join(vbCrLf, {cols}.Concat(rows).Select(Function(r) String.Join(",", r.Select(AddressOf Csv)))) & vbCrLf, utf8)
                Case ExportFormatType.TabSeperatedText
                    IO.File.WriteAllText(file, String.Join(vbCrLf, {cols}.Concat(rows).Select(Function(r) String.Join(vbTab, r.Select(Function(v) v.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " "))))) & vbCrLf, utf8)
                Case ExportFormatType.Text
                    IO.File.WriteAllText(file, String.Join(vbCrLf, Lines(title, params, cols, rows)) & vbCrLf, utf8)
                Case ExportFormatType.HTML32, ExportFormatType.HTML40
                    Dim h As New StringBuilder
                    h.Append("<html><head><meta charset=""utf-8""><title>").Append(WebUtility.HtmlEncode(title)).Append("</title></head><body>").AppendLine()
                    h.Append("<h1>").Append(WebUtility.HtmlEncode(title)).Append("</h1>").AppendLine()
                    For Each p In params
                        h.Append("<p>").Append(WebUtility.HtmlEncode(p)).Append("</p>").AppendLine()
                    Next
                    h.Append("<table border=""1""><tr>").Append(String.Concat(cols.Select(Function(c) "<th>" & WebUtility.HtmlEncode(c) & "</th>"))).Append("</tr>").AppendLine()
                    For Each r In rows
                        h.Append("<tr>").Append(String.Concat(r.Select(Function(v) "<td>" & WebUtility.HtmlEncode(v) & "</td>"))).Append("</tr>").AppendLine()
                    Next
                    h.Append("</table></body></html>").AppendLine()
                    IO.File.WriteAllText(file, h.ToString(), utf8)
                Case ExportFormatType.Xml
                    Dim t = If(_data Is Nothing, New DataTable, _data.Copy())
                    If String.IsNullOrEmpty(t.TableName) Then t.TableName = "Row"
                    t.WriteXml(file, XmlWriteMode.IgnoreSchema)
                Case ExportFormatType.WordForWindows, ExportFormatType.EditableRTF
                    Dim rtf As New StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0 Helvetica;}}\f0\fs18" & vbCrLf)
                    For Each l In Lines(title, params, cols, rows)
                        For Each ch In l
                            If ch = "\"c OrElse ch = "{"c OrElse ch = "}"c Then
                                rtf.Append("\"c).Append(ch)
                            ElseIf AscW(ch) > 127 Then
                                rtf.Append("\u").Append(If(AscW(ch) > 32767, AscW(ch) - 65536, AscW(ch))).Append("?")
                            Else
                                rtf.Append(ch)
                            End If
                        Next
                        rtf.Append("\par" & vbCrLf)
                    Next
                    rtf.Append("}")
                    IO.File.WriteAllText(file, rtf.ToString(), Encoding.ASCII)
                Case Else
                    Throw New NotSupportedException("Export format " & ExportOptions.ExportFormatType.ToString())
            End Select
        End Sub

        Private Shared Function Lines(title As String, params As List(Of String), cols As String(), rows As List(Of String())) As List(Of String)
            Dim l As New List(Of String) From {title}
            l.AddRange(params)
            l.Add("")
            l.Add(String.Join(" | ", cols))
            l.AddRange(rows.Select(Function(r) String.Join(" | ", r)))
            Return l
        End Function

        Private Shared Function Csv(s As String) As String
            If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _data = Nothing
            _params.Clear()
        End Sub
    End Class

End Namespace
