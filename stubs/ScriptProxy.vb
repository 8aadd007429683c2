' Stand-in for the host program's script proxy, Mellaria.SAF.ScriptProxy.SAFSBEproxy, whose report
' engine renders a document's report to a PDF file.
Namespace Mellaria.SAF.ScriptProxy

    Public Class SAFSBEproxy
        Public Sub ExportReport(ByVal ReportID As Integer, ByVal DocumentID As Object, ByVal FileName As String, ByVal Params As Object)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
