' Replacement for the E-arveldaja client library Mellaria.SAF.SAFEArveldaja.EArveldajaProxy.
Namespace Mellaria.SAF.SAFEArveldaja

    Public Class EArveldajaProxy
        Public Property LastError As String = ""
        Public Property Status As String = ""
        Public Property Message As String = ""

        Public Sub Init(ByVal UserName As String, ByVal Password As String, ByVal A As Object, ByVal B As Object)
        End Sub

        Public Function ForwardInvoice(ByVal XMLBase64 As String, ByVal PDFBase64 As String, ByVal Channel As String, ByVal OwnerRegNo As String, ByVal OwnerName As String, ByVal PartnerRegNo As String, ByVal PartnerName As String, ByVal InvoiceID As String, ByRef SendStatus As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
