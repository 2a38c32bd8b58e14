' Part of the renderer stand-ins (stubs/CrystalDecisions, stubs/ReportViewer): the PDF writer both compile
' in, each into its own root namespace.
Imports System.IO
Imports System.Text

''' <summary>Writes text lines as a PDF 1.4 document: A4 pages of 9 pt Helvetica (WinAnsi).</summary>
Friend Module PdfText
    Private Const LinesPerPage As Integer = 68, MaxChars As Integer = 120

    Function Write(lines As IEnumerable(Of String)) As Byte()
        ' Text goes through Windows-1252 to match the WinAnsi font encoding, so characters outside
        ' that code page come out as question marks. Lines are cut every 120 characters, even
        ' mid-word, rather than laid out from a report definition as the Report Viewer PDF
        ' renderer does.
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
