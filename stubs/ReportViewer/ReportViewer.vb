' Stand-in for Microsoft Report Viewer for Web Forms (Microsoft.Reporting.WebForms), with only what the Reports page
' calls: ReportViewer (a web control) with LocalReport and DocumentMapCollapsed; LocalReport with ReportPath,
' DataSources.Add(New ReportDataSource(name, DataTable)) and the seven-argument Render; Warning.
' Render("PDF") is a plain renderer: a PDF (Helvetica, A4) with the report's name, taken from its file name, then for
' each data source its name, its column names and its rows. The report definition file itself is not laid out.
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Web.UI.WebControls

Namespace Microsoft.Reporting.WebForms

    Public Class ReportViewer
        Inherits WebControl
        Public ReadOnly Property LocalReport As New LocalReport
        Public Property DocumentMapCollapsed As Boolean
    End Class

    Public Class ReportDataSource
        Public Property Name As String
        Public Property Value As Object

        Public Sub New(ByVal name As String, ByVal dataSourceValue As DataTable)
            Me.Name = name
            Value = dataSourceValue
        End Sub
    End Class

    Public Class Warning
    End Class

    Public Class LocalReport
        Public Property ReportPath As String
        Public ReadOnly Property DataSources As New List(Of ReportDataSource)

        Public Function Render(ByVal format As String, ByVal deviceInfo As String, ByRef mimeType As String, ByRef encoding As String,
                               ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            ' Only PDF is accepted here, whatever the case of the format name. The library's
            ' LocalReport also renders other export formats, which this stub rejects with
            ' NotSupportedException.
            If Not String.Equals(format, "PDF", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Rendering format '" & format & "' is not supported.")
            Dim file = (ReportPath & "").Replace("\", "/")
            If Not IO.File.Exists(file) Then Throw New FileNotFoundException("The report definition '" & ReportPath & "' could not be found.", ReportPath)
            Dim lines As New List(Of String) From {Path.GetFileNameWithoutExtension(file), ""}
            For Each ds In DataSources
                Dim t As DataTable = ds.Value
                lines.Add(ds.Name & " (" & t.Rows.Count & ")")
                lines.Add(String.Join(" | ", t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each r As DataRow In t.Rows
                    lines.Add(String.Join(" | ", r.ItemArray.Select(Function(v) v & "")))
                Next
                lines.Add("")
            Next
            mimeType = "application/pdf"
            encoding = Nothing
            fileNameExtension = "pdf"
            streams = New String() {}
            warnings = New Warning() {}
            ' deviceInfo is ignored, and the report definition is only checked to exist, never
            ' read or laid out. The library renders the report's own layout, whereas this stub
            ' returns a PDF listing each data source's name, row count, columns and rows as plain
            ' text lines.
            Return Pdf(lines)
        End Function

        ' A4 pages of 9 pt Helvetica lines, 68 a page, long lines wrapped at 110 characters
        Private Shared Function Pdf(ByVal content As List(Of String)) As Byte()
            Dim lines As New List(Of String)
            For Each l In content
                l = l.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
                Do
                    lines.Add(Left(l, 110))
                    l = Mid(l, 111)
                Loop While l <> ""
            Next
            Dim pages = (lines.Count + 67) \ 68, objs As New List(Of String), kids As New StringBuilder
            For p = 0 To pages - 1
                kids.Append(4 + 2 * p & " 0 R ")
            Next
            objs.Add("<< /Type /Catalog /Pages 2 0 R >>")
            objs.Add("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & pages & " >>")
            objs.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            Dim enc = Encoding.GetEncoding(1252)
            For p = 0 To pages - 1
                Dim s As New StringBuilder("BT /F1 9 Tf 11 TL 40 800 Td" & vbLf)
                For Each l In lines.Skip(p * 68).Take(68)
                    s.Append("(" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf)
                Next
                s.Append("ET")
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & 5 + 2 * p & " 0 R >>")
                objs.Add("<< /Length " & enc.GetByteCount(s.ToString()) & " >>" & vbLf & "stream" & vbLf & s.ToString() & vbLf & "endstream")
            Next
            Dim ms As New MemoryStream, offsets As New List(Of Long)
            Dim put = Sub(x As String)
                          Dim b = enc.GetBytes(x)
                          ms.Write(b, 0, b.Length)
                      End Sub
            put("%PDF-1.4" & vbLf)
            For i = 0 To objs.Count - 1
                offsets.Add(ms.Position)
                put(i + 1 & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = ms.Position
            put("xref" & vbLf & "0 " & objs.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                put(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            put("trailer" & vbLf & "<< /Size " & objs.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Return ms.ToArray()
        End Function
    End Class

End Namespace
