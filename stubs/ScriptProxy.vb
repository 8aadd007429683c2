' Stand-in for the host program's script proxy, Mellaria.SAF.ScriptProxy.SAFSBEproxy. The host's
' report engine is not rebuilt: ExportReport writes a small valid one-page PDF that names the
' report and the document.
Imports System.IO
Imports System.Text

Namespace Mellaria.SAF.ScriptProxy

    Public Class SAFSBEproxy
        Public Sub ExportReport(ByVal ReportID As Integer, ByVal DocumentID As Object, ByVal FileName As String, ByVal Params As Object)
            Dim text As String = "Report " & ReportID & ", document " & Convert.ToString(DocumentID)
            Dim content As String = "BT /F1 14 Tf 72 770 Td (" & text & ") Tj ET"
            Dim objects As String() = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objects.Length - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & objects.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset In offsets
                pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer << /Size " & objects.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            File.WriteAllText(FileName, pdf.ToString(), Encoding.ASCII)
        End Sub
    End Class

End Namespace
