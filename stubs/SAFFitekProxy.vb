' Replacement for the Fitek client library Mellaria.SAF.SAFFitekProxy.clsProxy (outside code that
' can't be had). It talks plain HTTP with basic authentication to the Fitek part of the stand-in
' server (stubs/Server) at the URL it is given. A failed call leaves its reason in LastError.
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Namespace Mellaria.SAF.SAFFitekProxy

    Public Class clsProxy
        Public Property LastError As String = ""
        Private mURL As String
        Private mAuth As String

        Public Sub Init(ByVal UserName As String, ByVal Password As String, ByVal URL As String, ByVal RegNo As String)
            mURL = URL.TrimEnd("/"c)
            mAuth = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(UserName & ":" & Password))
        End Sub

        Private Function Call_(ByVal Op As String, Optional ByVal Body As XElement = Nothing) As String
            Try
                Using client As New WebClient With {.Encoding = Encoding.UTF8}
                    client.Headers(HttpRequestHeader.Authorization) = mAuth
                    If Body Is Nothing Then Return client.DownloadString(mURL & "/" & Op)
                    Return client.UploadString(mURL & "/" & Op, Body.ToString())
                End Using
            Catch ex As WebException
                LastError = ex.Message
                If ex.Response IsNot Nothing Then LastError = New IO.StreamReader(ex.Response.GetResponseStream()).ReadToEnd()
                Return ""
            End Try
        End Function

        Public Function SendSaleInvoices(ByVal XML As String, ByVal Attachments As Dictionary(Of String, String)) As String
            Dim body As New XElement("SendSaleInvoices", XElement.Parse(XML))
            If Attachments IsNot Nothing Then
                body.Add(Attachments.Select(Function(a) New XElement("attachment", New XAttribute("invoiceId", a.Key), a.Value)))
            End If
            Return Call_("send", body)
        End Function

        Public Function GetBuyInvoicesCount() As Integer
            Dim count As String = Call_("count")
            Return If(count = "", 0, CInt(count))
        End Function

        Public Function GetBuyInvoices() As String
            Return Call_("buy", New XElement("GetBuyInvoices"))
        End Function

        ''' <summary>The service's reply, or Nothing when the call failed.</summary>
        Public Function SendExternalIdsDict(ByVal Ids As Dictionary(Of String, String)) As Object
            Dim reply As String = Call_("externalids", New XElement("ExternalIds", Ids.Select(Function(i) New XElement("id", New XAttribute("invoiceId", i.Key), i.Value))))
            Return If(reply = "", Nothing, reply)
        End Function

        Public Function GetPdf(ByVal InvoiceID As String, ByVal AttachmentType As Integer) As String
            Return Call_("pdf?invoiceId=" & Uri.EscapeDataString(InvoiceID) & "&type=" & AttachmentType)
        End Function
    End Class

End Namespace
