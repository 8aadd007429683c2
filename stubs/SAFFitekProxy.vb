' Replacement for the Fitek client library Mellaria.SAF.SAFFitekProxy.clsProxy.
Namespace Mellaria.SAF.SAFFitekProxy

    Public Class clsProxy
        Public Property LastError As String = ""

        Public Sub Init(ByVal UserName As String, ByVal Password As String, ByVal URL As String, ByVal RegNo As String)
        End Sub

        Public Function SendSaleInvoices(ByVal XML As String, ByVal Attachments As Dictionary(Of String, String)) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetBuyInvoicesCount() As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetBuyInvoices() As String
            Throw New NotImplementedException()
        End Function

        Public Function SendExternalIdsDict(ByVal Ids As Dictionary(Of String, String)) As Object
            Throw New NotImplementedException()
        End Function

        Public Function GetPdf(ByVal InvoiceID As String, ByVal AttachmentType As Integer) As String
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
