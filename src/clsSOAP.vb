' Builds SOAP 1.1 envelopes as strings and posts them over HTTP to the endpoint in URL, to send
' invoices, registries and registered-invoice numbers to an e-invoicing service and to fetch
' invoices, cost reports and PDF attachments from it. Each public request method starts from
' CreateSOAPHeader, appends an erp request element carrying AuthPhrase and the caller's XML,
' closes the envelope and passes it to SendRequest. SendRequest leaves either the response body or
' an error text in mResult, which the receive methods then parse. ReceiveInvoices and
' ReceiveCostReports also store the response's latestChange and includesLatest attributes for
' LastTS and LastDocument. URL and AuthPhrase, plus Since for the two receive calls, must be set
' before calling.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.IO
Imports System.Net
Imports System.Xml
Imports Mellaria.SAF.VB6Helper
Imports System.IO.MemoryStream
Imports System.Runtime.InteropServices

Friend Class clsSOAP

    Private WithEvents mInstanceContext As InstanceContext


    Public AuthPhrase As String
    Public URL As String
    Public Since As String
    Private HTTP_TIMEOUT As Integer
    ''' <summary>
    ''' Shared result buffer: SendRequest fills it with the raw response body on success, or with an
    ''' exception message or SOAP fault text on failure, and the receive methods parse it
    ''' afterwards.
    ''' </summary>
    Public mResult As String

    ''' <summary>
    ''' Filled only by ReceiveInvoices and ReceiveCostReports from the response element's
    ''' includesLatest and latestChange attributes, so a caller can tell whether more data remains
    ''' and where the next request should start.
    ''' </summary>
    Private bLastDocument As Boolean
    Private mLastTS As String

    Public Property HttpTimeout As Integer
        Get
            HttpTimeout = HTTP_TIMEOUT
        End Get
        Set(value As Integer)
            ' Zero or negative values are ignored, so the previous timeout (by default 300000 ms,
            ' five minutes) stays in force.
            If value > 0 Then HTTP_TIMEOUT = value
        End Set
    End Property

    Public ReadOnly Property LastDocument As Boolean
        Get
            LastDocument = bLastDocument
        End Get
    End Property

    Public ReadOnly Property LastTS As String
        Get
            LastTS = mLastTS
        End Get
    End Property

    ''' <summary>
    ''' Returns only the opening part of the envelope, with an empty soap:Header, ending just after
    ''' the soap:Body start tag; every caller must append its request element and then close Body
    ''' and Envelope itself.
    ''' </summary>
    Private Function CreateSOAPHeader() As String
        Dim Body As String
        Body = "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<soap:Envelope " &
            "xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" " &
            "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" " &
            "xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" " &
            "xmlns:erp=""http://e-arvetekeskus.eu/erp"">" &
            "<soap:Header>" &
            "</soap:Header>" &
            "<soap:Body>"

        CreateSOAPHeader = Body


    End Function

    ''' <summary>
    ''' Posts the envelope and returns True only when a response arrives without an exception; the
    ''' return value starts as False, so every Catch branch below ends with False.
    ''' </summary>
    Private Function SendRequest(ByVal sXMLRequest As String) As Boolean
        Dim oRequest As HttpWebRequest
        Dim oResponse As HttpWebResponse
        Dim xmlDoc As XmlDocument
        Dim st As Stream
        Dim sr As StreamReader
        SendRequest = False

        oRequest = DirectCast(WebRequest.CreateHttp(URL), HttpWebRequest)
        oRequest.Headers.Add("SOAP:Action")
        oRequest.ContentType = "text/xml;charset=""UTF-8"""
        oRequest.Accept = "text/xml"
        oRequest.Method = "POST"
        oRequest.Timeout = HTTP_TIMEOUT
        xmlDoc = New XmlDocument
        Try
            ' Parsing first rejects a malformed envelope before any connection is opened; for
            ' example, an unescaped ampersand in caller XML gives False with the parser's message
            ' in mResult.
            xmlDoc.LoadXml(sXMLRequest)
        Catch ex As Exception
            mResult = ex.Message
            Return False
        End Try
        ' Exceptions from opening the request stream are caught below and give False with mResult
        ' set.
        Try
            st = oRequest.GetRequestStream()
            Using st
                ' The parsed document, not the original string, is what gets written, so the bytes
                ' sent are the re-serialized XML.
                xmlDoc.Save(st)
                st.Close()
            End Using

            SendRequest = False
            oResponse = DirectCast(oRequest.GetResponse, HttpWebResponse)
            sr = New StreamReader(oResponse.GetResponseStream)
            Using sr
                mResult = sr.ReadToEnd()
                sr.Close()
            End Using

            oResponse.Close()
            SendRequest = True
        Catch ex As WebException
            ' A WebException without a response, such as a timeout or a failed connection, has no
            ' body to read, so only its message is kept.
            If ex.Response Is Nothing Then
                mResult = ex.Message
                Return False
            End If
            ' An HTTP error that carries a body, such as a SOAP fault returned with status 500, is
            ' read in full before trying to narrow it down.
            sr = New StreamReader(ex.Response.GetResponseStream)
            Using sr
                mResult = sr.ReadToEnd()
                sr.Close()
            End Using
            Dim xmlDoc2 As XmlDocument = New XmlDocument()
            Try
                xmlDoc2.LoadXml(mResult)
                ' The unprefixed XPath matches only a faultstring element in no namespace, which
                ' is how SOAP 1.1 faults carry it; if none is found, or the body is not XML,
                ' mResult keeps the whole body.
                Dim node As XmlNodeList = xmlDoc2.SelectNodes("//faultstring")
                If node.Count > 0 Then
                    mResult = node(0).InnerXml
                End If
            Catch
            End Try

        Catch ex As ProtocolViolationException
            mResult = ex.Message
        Catch ex As InvalidOperationException
            mResult = ex.Message
        Catch ex As NotSupportedException
            mResult = ex.Message
        Catch ex As Exception
            mResult = ex.Message
        End Try


    End Function

    ''' <summary>
    ''' mBody is placed directly inside EInvoiceRequest, and one PdfAttachment element per FileDic
    ''' entry follows it; a Nothing FileDic simply sends no attachments.
    ''' </summary>
    Public Function SendInvoices(ByRef mBody As String, ByRef FileDic As Dictionary(Of String, String)) As Boolean
        Dim invoiceID As String
        Dim attach As String
        Dim sBody As String
        sBody = CreateSOAPHeader()
        sBody += "<erp:EInvoiceRequest authPhrase=""" & AuthPhrase & """>" + mBody

        If Not FileDic Is Nothing Then
            ' The key becomes the invoiceId attribute and the value is inserted verbatim as
            ' element content, so it must already be valid XML text.
            For Each invoiceID In FileDic.Keys()
                attach = FileDic(invoiceID)
                sBody += "<erp:PdfAttachment invoiceId=""" & invoiceID & """>"
                sBody += attach + "</erp:PdfAttachment>"
            Next
        End If
        sBody += "</erp:EInvoiceRequest></soap:Body></soap:Envelope>"
        SendInvoices = False
        If SendRequest(sBody) Then
            SendInvoices = True
            WriteLog("SOAP ack OK", True)
        End If

    End Function
    ''' <summary>
    ''' InvoiceDic must not be Nothing, because its keys are enumerated without a check; each entry
    ''' becomes one RegisteredInvoice carrying its document number.
    ''' </summary>
    Public Function SendRegisteredInvoices(ByRef InvoiceDic As Dictionary(Of String, String)) As Boolean
        Dim invoiceID As String
        Dim docNumber As String
        Dim sBody As String
        sBody = CreateSOAPHeader()
        sBody += "<erp:BuyInvoiceRegisteredRequest authPhrase=""" & AuthPhrase & """>"
        For Each invoiceID In InvoiceDic.Keys
            docNumber = InvoiceDic(invoiceID)
            sBody += "<erp:RegisteredInvoice invoiceId=""" & invoiceID & """>"
            sBody += "<erp:ErpDocumentNumber>" & docNumber & "</erp:ErpDocumentNumber>"
            sBody += "</erp:RegisteredInvoice>"
        Next
        sBody += "</erp:BuyInvoiceRegisteredRequest></soap:Body></soap:Envelope>"
        SendRegisteredInvoices = False
        If SendRequest(sBody) Then
            WriteLog("Invoices registered", True)
            SendRegisteredInvoices = True
        End If

    End Function


    Public Function SendRegisters(ByRef mBody As String, ByRef SAFType As String, ByRef Replace_Renamed As Boolean) As Boolean
        Dim sBody As String
        Dim sterp As String
        sBody = CreateSOAPHeader()
        ' Option Compare Text makes these comparisons case-insensitive; any value other than the
        ' two named types selects DimensionRegistryRequest.
        If SAFType = "BRAccount" Then
            sterp = "AccountPlanRequest"
        Else
            If SAFType = "GRCompany" Then
                sterp = "ClientRegistryRequest"
            Else
                sterp = "DimensionRegistryRequest"
            End If
        End If


        ' Replace_Renamed is sent as replace YES or NO; parse is always YES.
        sBody += "<erp:" & sterp & " format=""AXAPTA"" replace=""" & If(Replace_Renamed, "YES", "NO") & """ parse=""YES"" authPhrase=""" & AuthPhrase & """>"

        sBody += mBody

        sBody += "</erp:" & sterp & "></soap:Body></soap:Envelope>"
        SendRegisters = False

        If SendRequest(sBody) Then
            SendRegisters = True
            WriteLog("SOAP ack OK", True)
        End If


    End Function

    ''' <summary>
    ''' On success, mBody is replaced by the first E_Invoice element of the response, and LastTS and
    ''' LastDocument are updated for the next call.
    ''' </summary>
    Public Function ReceiveInvoices(ByRef mBody As String, ByVal EAKFormat As String) As Boolean
        Dim sBody As String
        Dim sFormat As String
        sBody = CreateSOAPHeader()

        ' An empty EAKFormat selects the default format, "1.2" selects E_INV_1_2, and any other
        ' value sends no format attribute at all.
        If EAKFormat = "" Then
            sFormat = "format=""AXAPTA"""
        ElseIf EAKFormat = "1.2" Then
            sFormat = "format=""E_INV_1_2"""
        Else

            sFormat = ""
        End If

        ' Since is reformatted into day-month-year with a 24-hour time before being put into the
        ' since attribute.
        sBody += "<erp:BuyInvoiceRequest since=""" & Vb6Format(Since, "DD-MM-YYYY HH:NN:SS") & """ " & sFormat & " authPhrase=""" & AuthPhrase & """>" + mBody

        sBody += "</erp:BuyInvoiceRequest></soap:Body></soap:Envelope>"
        ReceiveInvoices = False
        If SendRequest(sBody) Then
            ReceiveInvoices = True
            WriteLog("SOAP ack OK", True)
            Dim xmlResultList As XmlDocument
            xmlResultList = New XmlDocument
            Try
                xmlResultList.LoadXml(mResult)
                Dim xmlns As XmlNamespaceManager
                xmlns = New XmlNamespaceManager(xmlResultList.NameTable)
                xmlns.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlns.AddNamespace("erp", "http://e-arvetekeskus.eu/erp")
                Dim inode As XmlNode
                inode = xmlResultList.SelectSingleNode("//erp:BuyInvoicesResponse", xmlns)
                If inode IsNot Nothing Then
                    ' If either attribute is missing, GetNamedItem returns Nothing and reading
                    ' Value throws; the Catch below then logs the exception and returns False.
                    mLastTS = inode.Attributes.GetNamedItem("latestChange").Value
                    bLastDocument = inode.Attributes.GetNamedItem("includesLatest").Value = "YES"
                Else
                    ReceiveInvoices = False
                    WriteLog("RpcStruct basename is not BuyInvoicesResponse", False)
                    ReceiveInvoices = False
                    Exit Function

                End If

                ' Unprefixed, so this matches an E_Invoice element only when it is in no
                ' namespace; LastTS and LastDocument stay updated even when this lookup fails and
                ' False is returned.
                inode = xmlResultList.SelectSingleNode("//E_Invoice", xmlns)
                If inode IsNot Nothing Then
                    mBody = inode.OuterXml

                Else
                    ReceiveInvoices = False
                    WriteLog("RpcResult basename is not E_Invoice", False)

                End If

            Catch ex As Exception
                WriteLog("Exception occured:" & ex.Message, False)
                ReceiveInvoices = False
            End Try

        End If

    End Function

    ''' <summary>
    ''' Same flow as ReceiveInvoices, but for cost reports, and with no format attribute.
    ''' </summary>
    Public Function ReceiveCostReports(ByRef mBody As String) As Boolean
        Dim sBody As String
        Dim sFormat As String
        Dim sDate As String
        Dim sTime As String
        Dim sMonth As String
        Dim sYear As String
        sBody = CreateSOAPHeader()

        sFormat = ""
        ' A value that has both fractional seconds and an offset is cut at the first dot, and the
        ' public Since field itself is overwritten with the shortened text.
        If InStr(Since, ".") > 0 AndAlso InStr(Since, "+") > 0 Then
            Since = Left(Since, InStr(Since, ".") - 1)
        End If
        ' Fixed positions assume a day-month-year layout: characters 1–2 are the day, 4–5 the
        ' month and 7–10 the year, reassembled below as year-month-day.
        sDate = Left(Since, 2)
        sMonth = Mid(Since, 4, 2)
        sYear = Mid(Since, 7, 4)
        sTime = Vb6Format(Since, "HH:NN:SS")

        ' The resulting since value has the form YYYY-MM-DDTHH:NN:SS.
        sBody += "<erp:CostReportExportRequest since=""" & sYear & "-" & sMonth & "-" & sDate & "T" & sTime & """ " & sFormat & " authPhrase=""" & AuthPhrase & """>" + mBody

        sBody += "</erp:CostReportExportRequest></soap:Body></soap:Envelope>"
        ReceiveCostReports = False
        If SendRequest(sBody) Then
            ReceiveCostReports = True
            WriteLog("SOAP ack OK", True)
            Dim xmlResultList As XmlDocument
            xmlResultList = New XmlDocument
            Try
                xmlResultList.LoadXml(mResult)
                Dim xmlns As XmlNamespaceManager
                xmlns = New XmlNamespaceManager(xmlResultList.NameTable)
                xmlns.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlns.AddNamespace("erp", "http://e-arvetekeskus.eu/erp")
                Dim inode As XmlNode
                inode = xmlResultList.SelectSingleNode("//erp:CostReportExportResponse", xmlns)
                If inode IsNot Nothing Then
                    mLastTS = inode.Attributes.GetNamedItem("latestChange").Value
                    bLastDocument = inode.Attributes.GetNamedItem("includesLatest").Value = "YES"
                Else
                    ReceiveCostReports = False
                    WriteLog("RpcStruct basename is not CostReportExportResponse", False)
                    ReceiveCostReports = False
                    Exit Function

                End If

                inode = xmlResultList.SelectSingleNode("//E_CostReport", xmlns)
                If inode IsNot Nothing Then
                    mBody = inode.OuterXml

                Else
                    ReceiveCostReports = False
                    WriteLog("RpcResult basename is not E_CostReport", False)
                    ' Gives the caller a readable reason in place of the raw response body when no
                    ' cost report came back.
                    mResult = "No invoices to return"
                End If

            Catch ex As Exception
                WriteLog("Exception occured:" & ex.Message, False)
                ReceiveCostReports = False
            End Try

        End If

    End Function
    ''' <summary>
    ''' Requests only the invoice document for one invoiceId, starting at index 1, and on success
    ''' returns the first unprefixed InvoiceAttachment element of the response through mBody.
    ''' </summary>
    Public Function GetPDF(ByRef mBody As String, ByVal InvoiceID As String) As Boolean
        Dim sBody As String
        sBody = CreateSOAPHeader()

        sBody += "<erp:InvoiceAttachmentRequest onlyInvoice=""YES"" startIndex=""1"" authPhrase=""" & AuthPhrase & """>"
        sBody += "<erp:invoiceId>" & InvoiceID & "</erp:invoiceId>"
        sBody += "</erp:InvoiceAttachmentRequest></soap:Body></soap:Envelope>"
        GetPDF = False
        If SendRequest(sBody) Then
            GetPDF = True
            WriteLog("SOAP ack OK", True)
            Dim xmlResultList As XmlDocument
            xmlResultList = New XmlDocument
            Try
                xmlResultList.LoadXml(mResult)
                Dim xmlns As XmlNamespaceManager
                xmlns = New XmlNamespaceManager(xmlResultList.NameTable)
                xmlns.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlns.AddNamespace("erp", "http://e-arvetekeskus.eu/erp")
                Dim inode As XmlNode
                inode = xmlResultList.SelectSingleNode("//InvoiceAttachment", xmlns)
                If inode IsNot Nothing Then
                Else
                    GetPDF = False
                    WriteLog("RpcStruct basename is not InvoiceAttachment", False)
                    GetPDF = False
                    Exit Function

                End If

                ' The same lookup is repeated, so after the existence check above this branch
                ' always finds the node.
                inode = xmlResultList.SelectSingleNode("//InvoiceAttachment", xmlns)
                If inode IsNot Nothing Then
                    mBody = inode.OuterXml

                Else
                    GetPDF = False
                    WriteLog("RpcResult basename is not InvoiceAttachment", False)

                End If

            Catch ex As Exception
                WriteLog("Exception occured:" & ex.Message, False)
                GetPDF = False
            End Try

        End If


    End Function

    ''' <summary>
    ''' Sets the default HTTP timeout, in milliseconds, used by SendRequest.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        ' Initialize variables 
        HTTP_TIMEOUT = 300000
    End Sub
    ''' <summary>
    ''' Running the initializer here means every new instance starts with the 300000 ms timeout
    ''' before HttpTimeout can change it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
