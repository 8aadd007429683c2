' Replacement for the E-arveldaja client library Mellaria.SAF.SAFEArveldaja.EArveldajaProxy
' (outside code that can't be had). It forwards an invoice over plain HTTP to the E-arveldaja part
' of the stand-in server (stubs/Server). Init is given no address, so the address comes from the
' setting EARVELDAJA_URL (an environment variable), e.g. http://127.0.0.1:8089/earveldaja.
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Namespace Mellaria.SAF.SAFEArveldaja

    Public Class EArveldajaProxy
        Public Property LastError As String = ""
        Public Property Status As String = ""
        Public Property Message As String = ""

        Public Sub Init(ByVal UserName As String, ByVal Password As String, ByVal A As Object, ByVal B As Object)
        End Sub

        ''' <summary>True when the service answered; Status and Message then hold its verdict.</summary>
        Public Function ForwardInvoice(ByVal XMLBase64 As String, ByVal PDFBase64 As String, ByVal Channel As String, ByVal OwnerRegNo As String, ByVal OwnerName As String, ByVal PartnerRegNo As String, ByVal PartnerName As String, ByVal InvoiceID As String, ByRef SendStatus As String) As Boolean
            LastError = "" : Status = "" : Message = ""
            Dim url As String = Environment.GetEnvironmentVariable("EARVELDAJA_URL")
            If String.IsNullOrEmpty(url) Then
                LastError = "The E-arveldaja address is not set (EARVELDAJA_URL)"
                Return False
            End If
            Dim body As New XElement("ForwardInvoice", New XAttribute("invoiceId", InvoiceID), New XAttribute("channel", Channel),
                New XAttribute("owner", OwnerRegNo), New XAttribute("ownerName", OwnerName), New XAttribute("partner", PartnerRegNo),
                New XAttribute("partnerName", PartnerName), New XElement("xml", XMLBase64), New XElement("pdf", PDFBase64))
            Try
                Using client As New WebClient With {.Encoding = Encoding.UTF8}
                    Dim reply = XElement.Parse(client.UploadString(url.TrimEnd("/"c) & "/forward", body.ToString()))
                    Status = CStr(reply.Attribute("status"))
                    Message = CStr(reply.Attribute("message"))
                End Using
            Catch ex As Exception
                LastError = ex.Message
                Return False
            End Try
            SendStatus = Status
            Return True
        End Function
    End Class

End Namespace
