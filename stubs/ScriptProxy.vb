' Stand-in for the host's report proxy (Mellaria.SAF.ScriptProxy): a report renderer is not
' rebuilt, so ExportReport writes a small PDF that names the report and the document.
Namespace Mellaria.SAF.ScriptProxy

    Public Class SAFSBEproxy

        Public ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub ExportReport(ReportID As Integer, DocumentID As Integer, FileName As String)
            Dim text As String = "Report " & ReportID & ", document " & DocumentID
            Dim stream As String = "BT /F1 12 Tf 72 720 Td (" & text & ") Tj ET"
            Dim objects As String() = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                "<< /Length " & stream.Length & " >>" & vbLf & "stream" & vbLf & stream & vbLf & "endstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim pdf As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objects.Length - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & objects.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset As Integer In offsets
                pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & objects.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            IO.File.WriteAllText(FileName, pdf.ToString(), System.Text.Encoding.ASCII)
        End Sub

    End Class

End Namespace
