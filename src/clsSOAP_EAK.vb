' Builds SOAP envelopes for a remote invoice service by joining strings, posts them over HTTP, and
' exposes the reply or error text through Result. Each public operation starts with
' CreateSOAPHeader, adds an erp: request element that carries AuthPhrase and XML from the caller,
' closes the envelope, and passes the string to SendRequest. SendRequest stores the reply body, a
' fault string or an exception message in mResult. The receive operations then parse mResult
' again, store latestChange and includesLatest in LastTS and LastDocument for the caller's next
' call, and return the payload through the ByRef mBody. Option Compare Text makes every string "="
' below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.ServiceModel
Imports Mellaria.SAF.VB6Helper.VB6Helper

Class clsSOAP_EAK
    Implements SOAPInterface

    ''' <summary>
    ''' Default of 300000 ms (5 × 60 × 1000), which is five minutes, because HttpWebRequest.Timeout
    ''' is measured in milliseconds.
    ''' </summary>
    Private HTTP_TIMEOUT As Integer = 5 * 60 * 1000
    ''' <summary>
    ''' Shared by SendRequest and every operation: it holds the last response body, the extracted
    ''' faultstring, or an exception message, depending on how the last call ended.
    ''' </summary>
    Private mResult As String
    ''' <summary>
    ''' Set only by the receive methods when the response root is found; otherwise it keeps the
    ''' value from an earlier call.
    ''' </summary>
    Private bLastDocument As Boolean
    Private mLastTS As String
    Private WithEvents mInstanceContext As InstanceContext
    Public Property AuthPhrase As String Implements SOAPInterface.AuthPhrase
    Public Property URL As String Implements SOAPInterface.URL
    Public Property Since As String Implements SOAPInterface.Since

    Public ReadOnly Property Result As String Implements SOAPInterface.Result
        Get
            Return mResult
        End Get
    End Property


    Property HttpTimeout() As Integer Implements SOAPInterface.HttpTimeout
        Get
            Return HTTP_TIMEOUT
        End Get
        Set(value As Integer)
            ' Zero or negative values are ignored, so the previous timeout stays in force.
            If value > 0 Then
                HTTP_TIMEOUT = value
            End If
        End Set
    End Property

    ReadOnly Property LastDocument() As Boolean Implements SOAPInterface.LastDocument
        Get
            Return bLastDocument
        End Get
    End Property

    ReadOnly Property LastTS() As String Implements SOAPInterface.LastTS
        Get
            Return mLastTS
        End Get
    End Property

    ''' <summary>
    ''' Opens the envelope and Body and declares the soap, xsi, xsd and erp prefixes; every caller
    ''' must append its own closing Body and Envelope tags.
    ''' </summary>
    Private Function CreateSOAPHeader() As String
        CreateSOAPHeader = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                            "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:erp=""http://e-arvetekeskus.eu/erp"">" &
                            "<soap:Header></soap:Header><soap:Body>"
    End Function
    ''' <summary>
    ''' Returns True only when the server answered with a success status, and mResult then holds the
    ''' raw reply; every failure path returns False with a message in mResult.
    ''' </summary>
    Private Function SendRequest(ByVal sXMLRequest As String) As Boolean
        Dim hwr As HttpWebRequest = WebRequest.CreateHttp(URL)
        ' WebHeaderCollection.Add(String) splits on the colon, so this sends a header named SOAP
        ' with the value Action.
        hwr.Headers.Add("SOAP:Action")
        hwr.ContentType = "text/xml;charset=""UTF-8"""
        hwr.Accept = "text/xml"
        hwr.Method = "POST"
        hwr.Timeout = HTTP_TIMEOUT
        Dim Request As New XmlDocument
        Try
            ' Parsing the request first rejects malformed XML (for example unescaped caller
            ' values) before any network traffic, with the parser message in mResult.
            Request.LoadXml(sXMLRequest)
        Catch e As Exception
            mResult = e.Message
            Return False
        End Try

        ' A failure while connecting or writing the body is caught below, so it returns False
        ' with Result set.
        Try
            Using Stream As IO.Stream = hwr.GetRequestStream()
                Request.Save(Stream)
                Stream.Close()
            End Using
            ' Set to False before the response is read, so an exception thrown from here on leaves
            ' the function returning False.
            SendRequest = False
            ' GetResponse throws WebException for error status codes, such as the 500 that a SOAP
            ' fault usually carries, so those replies are handled in the catch below.
            Dim hwrs As HttpWebResponse = hwr.GetResponse
            Using Reader As StreamReader = New StreamReader(hwrs.GetResponseStream)
                mResult = Reader.ReadToEnd
                Reader.Close()
            End Using
            hwrs.Close()
            SendRequest = True
        Catch webex As WebException
            ' No response at all (timeout, name resolution or connection failure) leaves only the
            ' exception message.
            If webex.Response Is Nothing Then
                mResult = webex.Message
                Return False
            End If
            ' The error body is read even on failure, so Result can show the server's own text.
            Using Reader As StreamReader = New StreamReader(webex.Response.GetResponseStream)
                mResult = Reader.ReadToEnd
                Reader.Close()
            End Using
            Dim Response As XmlDocument = New XmlDocument
            ' If the error body is XML with a faultstring element in no namespace, Result becomes
            ' its inner XML; otherwise, or if parsing fails, the raw body stays in mResult.
            Try
                Response.LoadXml(mResult)
                Dim xnList As XmlNodeList = Response.SelectNodes("//faultstring")
                If xnList.Count > 0 Then
                    mResult = xnList(0).InnerXml
                End If

            Catch
            End Try
        Catch pe As ProtocolViolationException
            ' These handlers only record the message, so the function still returns False.
            mResult = pe.Message
        Catch ioe As InvalidOperationException
            mResult = ioe.Message
        Catch nse As NotSupportedException
            mResult = nse.Message
        Catch ex As Exception
            mResult = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Wraps the caller's invoice XML in EInvoiceRequest and adds one PdfAttachment per dictionary
    ''' entry; keys and contents are inserted without escaping, so they must already be valid in an
    ''' attribute and as element content.
    ''' </summary>
    Public Function SendInvoices(ByRef mBody As String, ByRef FileDic As Dictionary(Of String, String)) As Boolean Implements SOAPInterface.SendInvoices
        Dim sReq As String
        Dim sKey As String
        Dim sFileContent As String

        'Build soap request
        sReq = CreateSOAPHeader()

        sReq = sReq & "<erp:EInvoiceRequest authPhrase=""" & AuthPhrase & """>"
        sReq = sReq & mBody

        ' A Nothing dictionary sends the invoices with no attachments. An entry "123" → content
        ' becomes <erp:PdfAttachment invoiceId="123">content</erp:PdfAttachment>.
        If Not FileDic Is Nothing Then
            For Each sKey In FileDic.Keys
                sFileContent = FileDic(sKey)
                sReq = sReq & "<erp:PdfAttachment invoiceId=""" & sKey & """>"
                sReq = sReq & sFileContent
                sReq = sReq & "</erp:PdfAttachment>"
            Next
        End If

        sReq = sReq & "</erp:EInvoiceRequest></soap:Body></soap:Envelope>"

        SendInvoices = False

        ' True means only that the server accepted the request; the reply is not inspected here
        ' and stays in Result.
        If SendRequest(sReq) Then
            SendInvoices = True
            WriteLog("SOAP ack OK", True)
        End If

    End Function


    ''' <summary>
    ''' Sends one RegisteredInvoice element per entry, keyed by invoice id with the ERP document
    ''' number as its child. For example, {"77": "ERP-5"} gives invoiceId="77" with
    ''' &lt;erp:ErpDocumentNumber&gt;ERP-5&lt;/erp:ErpDocumentNumber&gt;.
    ''' </summary>
    Public Function SendRegisteredInvoices(ByRef InvoiceDic As Dictionary(Of String, String)) As Boolean Implements SOAPInterface.SendRegisteredInvoices
        Dim sInvoiceID As String
        Dim sErpDocumentNumber As String

        'Build soap request
        Dim sReq As String = CreateSOAPHeader()
        sReq = sReq & "<erp:BuyInvoiceRegisteredRequest authPhrase=""" & AuthPhrase & """>"

        For Each sInvoiceID In InvoiceDic.Keys
            sErpDocumentNumber = InvoiceDic(sInvoiceID)
            sReq = sReq & "<erp:RegisteredInvoice invoiceId=""" & sInvoiceID & """>" &
                    "<erp:ErpDocumentNumber>" & sErpDocumentNumber & "</erp:ErpDocumentNumber>"
            sReq = sReq & "</erp:RegisteredInvoice>"
        Next

        sReq = sReq & "</erp:BuyInvoiceRegisteredRequest></soap:Body></soap:Envelope>"

        SendRegisteredInvoices = False

        If SendRequest(sReq) Then
            WriteLog("Invoices registered", True)
            SendRegisteredInvoices = True
        End If
    End Function

    ''' <summary>
    ''' Posts register data under a root chosen from SAFType, with the format fixed to AXAPTA and
    ''' parse fixed to YES.
    ''' </summary>
    Public Function SendRegisters(ByRef mBody As String, ByRef SAFType As String, ByRef Replace_Renamed As Boolean) As Boolean Implements SOAPInterface.SendRegisters
        Dim sReq As String
        Dim sRpcStruct As String

        'Build soap request
        sReq = CreateSOAPHeader()
        ' The comparison is case-insensitive, so "braccount" also selects AccountPlanRequest. Any
        ' other value, including an empty one, falls through to DimensionRegistryRequest.
        If SAFType = "BRAccount" Then
            sRpcStruct = "AccountPlanRequest"
        ElseIf SAFType = "GRCompany" Then
            sRpcStruct = "ClientRegistryRequest"
        Else
            sRpcStruct = "DimensionRegistryRequest"
        End If

        sReq = sReq & "<erp:" & sRpcStruct
        ' Replace_Renamed becomes replace="YES" or replace="NO".
        sReq = sReq & " format=""AXAPTA"" replace=""" & If(Replace_Renamed, "YES", "NO") & """ parse=""YES"" authPhrase=""" & AuthPhrase & """>" & mBody
        sReq = sReq & "</erp:" & sRpcStruct & "></soap:Body></soap:Envelope>"

        SendRegisters = False

        If SendRequest(sReq) Then
            SendRegisters = True
            WriteLog("SOAP ack OK", True)
        End If

    End Function
    ''' <summary>
    ''' Requests buy invoices changed since the Since property and returns the first E_Invoice
    ''' element in mBody; LastTS and LastDocument let the caller ask for the next batch.
    ''' </summary>
    Public Function ReceiveInvoices(ByRef mBody As String, ByVal EAKFormat As String) As Boolean Implements SOAPInterface.ReceiveInvoices
        Dim sFormat As String
        'Build soap request
        Dim sReq As String = CreateSOAPHeader()
        ' An empty EAKFormat asks for AXAPTA and "1.2" asks for E_INV_1_2; any other value omits
        ' the format attribute entirely.
        If EAKFormat = "" Then
            sFormat = "format=""AXAPTA"""
        ElseIf EAKFormat = "1.2" Then
            sFormat = "format=""E_INV_1_2"""
        Else
            sFormat = ""
        End If
        ' Since goes through Vb6Format with the day-first pattern "DD-MM-YYYY HH:NN:SS";
        ' AuthPhrase and mBody are inserted without escaping.
        sReq = sReq & "<erp:BuyInvoiceRequest since=""" & Vb6Format(Since, "DD-MM-YYYY HH:NN:SS") & """ " & sFormat & " authPhrase=""" & AuthPhrase & """>" & mBody
        sReq = sReq & "</erp:BuyInvoiceRequest></soap:Body></soap:Envelope>"

        ReceiveInvoices = False

        ' The result is set to True here but can be turned back to False by any parsing step
        ' below, while the reply stays in mResult.
        If SendRequest(sReq) Then
            ReceiveInvoices = True
            WriteLog("SOAP ack OK", True)
            Dim xmlDoc As XmlDocument = New XmlDocument
            Try
                xmlDoc.LoadXml(mResult)
                Dim xnsManager As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                xnsManager.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xnsManager.AddNamespace("erp", "http://e-arvetekeskus.eu/erp")

                'Get information about last document
                Dim xnRoot As XmlNode
                ' The root is found through the erp prefix, so it must be in that namespace. If
                ' the latestChange or includesLatest attribute is missing, GetNamedItem returns
                ' Nothing and the Catch returns False; a missing includesLatest still leaves
                ' LastTS updated.
                xnRoot = xmlDoc.SelectSingleNode("//erp:BuyInvoicesResponse", xnsManager)
                If Not xnRoot Is Nothing Then
                    mLastTS = xnRoot.Attributes.GetNamedItem("latestChange").Value
                    ' With Option Compare Text, "yes" also counts as the last document.
                    bLastDocument = (xnRoot.Attributes.GetNamedItem("includesLatest").Value = "YES")
                Else
                    ReceiveInvoices = False : WriteLog("RpcStruct basename is not BuyInvoicesResponse", False) : Return False
                End If

                'Get the file content
                Dim xnvat As XmlNode
                ' E_Invoice is looked up without a prefix, so it matches only an element in no
                ' namespace; only the first match is returned.
                xnvat = xmlDoc.SelectSingleNode("//E_Invoice", xnsManager)
                If Not xnvat Is Nothing Then
                    'Read the file contents
                    mBody = xnvat.OuterXml
                Else
                    ' mBody is left unchanged, but LastTS and LastDocument have already been
                    ' updated from the root.
                    ReceiveInvoices = False : WriteLog("RpcResult basename is not E_Invoice", False)
                End If
            Catch e As Exception
                ' Any parse or lookup error is logged and turns the result to False; mResult still
                ' holds the raw reply.
                WriteLog("Exception occured:" & e.Message, False)
                ReceiveInvoices = False
            End Try
        End If


    End Function

    ''' <summary>
    ''' Follows the same steps as ReceiveInvoices but asks for sale invoices and appends a fixed
    ''' state element of SENT after the caller's body.
    ''' </summary>
    Public Function ReceiveSaleInvoices(ByRef mBody As String, ByVal EAKFormat As String) As Boolean Implements SOAPInterface.ReceiveSaleInvoices
        Dim sFormat As String
        'Build soap request
        Dim sReq As String = CreateSOAPHeader()
        If EAKFormat = "" Then
            sFormat = "format=""AXAPTA"""
        ElseIf EAKFormat = "1.2" Then
            sFormat = "format=""E_INV_1_2"""
        Else
            sFormat = ""
        End If
        sReq = sReq & "<erp:SaleInvoiceExportRequest since=""" & Vb6Format(Since, "DD-MM-YYYY HH:NN:SS") & """ " & sFormat & " authPhrase=""" & AuthPhrase & """>" & mBody
        ' The CRLFs are whitespace between elements, so the request parses the same without them.
        sReq = sReq & vbCrLf &
                "<erp:state>SENT</erp:state>" &
                vbCrLf
        sReq = sReq & "</erp:SaleInvoiceExportRequest></soap:Body></soap:Envelope>"

        ReceiveSaleInvoices = False

        If SendRequest(sReq) Then
            ReceiveSaleInvoices = True
            WriteLog("SOAP ack OK", True)
            Dim xmlDoc As XmlDocument = New XmlDocument
            Try
                xmlDoc.LoadXml(mResult)
                Dim xnsManager As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                xnsManager.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xnsManager.AddNamespace("erp", "http://e-arvetekeskus.eu/erp")

                'Get information about last document
                Dim xnRoot As XmlNode
                ' The paging attributes are read from SaleInvoiceExportResponse, the same way as
                ' for buy invoices.
                xnRoot = xmlDoc.SelectSingleNode("//erp:SaleInvoiceExportResponse", xnsManager)
                If Not xnRoot Is Nothing Then
                    mLastTS = xnRoot.Attributes.GetNamedItem("latestChange").Value
                    bLastDocument = (xnRoot.Attributes.GetNamedItem("includesLatest").Value = "YES")
                Else
                    ReceiveSaleInvoices = False : WriteLog("RpcStruct basename is not SaleInvoicesExportResponse", False) : Return False
                End If

                'Get the file content
                Dim xnvat As XmlNode
                xnvat = xmlDoc.SelectSingleNode("//E_Invoice", xnsManager)
                If Not xnvat Is Nothing Then
                    'Read the file contents
                    mBody = xnvat.OuterXml
                Else
                    ReceiveSaleInvoices = False : WriteLog("RpcResult basename is not E_Invoice", False)
                End If
            Catch e As Exception
                WriteLog("Exception occured:" & e.Message, False)
                ReceiveSaleInvoices = False
            End Try
        End If


    End Function
    ''' <summary>
    ''' Requests cost reports since the Since property, but builds an ISO-style timestamp by hand
    ''' instead of the day-first format used by the invoice calls.
    ''' </summary>
    Public Function ReceiveCostReports(ByRef mBody As String) As Boolean Implements SOAPInterface.ReceiveCostReports
        Dim StartingDate As String
        Dim StartingMonth As String
        Dim StartingYear As String
        Dim LastTime As String
        Dim sSince As String
        'Build soap request
        Dim sReq As String = CreateSOAPHeader()
        sSince = ""
        ' A value holding both "." and "+", such as "DD-MM-YYYY HH:NN:SS.fff+hh:mm", is cut at its
        ' first dot. This writes back to the Since property, so the shorter value is what later
        ' calls see.
        If InStr(Since, ".") > 0 AndAlso InStr(Since, "+") > 0 Then
            Since = Left(Since, InStr(Since, ".") - 1)
        End If
        ' Fixed positions assume "DD-MM-YYYY …" with one-character separators: characters 1–2 are
        ' the day, 4–5 the month and 7–10 the year, so the request gets
        ' since="YYYY-MM-DDTHH:NN:SS".
        StartingDate = Left(Since, 2)
        StartingMonth = Mid(Since, 4, 2)
        StartingYear = Mid(Since, 7, 4)
        LastTime = Vb6Format(Since, "HH:NN:SS")
        ' sSince is always empty here, so it adds only an extra space inside the start tag.
        sReq = sReq & "<erp:CostReportExportRequest since=""" & StartingYear & "-" & StartingMonth & "-" & StartingDate & "T" & LastTime & """ " & sSince & " authPhrase=""" & AuthPhrase & """>" & mBody
        sReq = sReq & "</erp:CostReportExportRequest></soap:Body></soap:Envelope>"

        ReceiveCostReports = False

        If SendRequest(sReq) Then
            ReceiveCostReports = True
            WriteLog("SOAP ack OK", True)
            Dim xmlDoc As XmlDocument = New XmlDocument
            Try
                xmlDoc.LoadXml(mResult)
                Dim xnsManager As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                xnsManager.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xnsManager.AddNamespace("erp", "http://e-arvetekeskus.eu/erp")

                'Get information about last document
                Dim xnRoot As XmlNode
                xnRoot = xmlDoc.SelectSingleNode("//erp:CostReportExportResponse", xnsManager)
                If Not xnRoot Is Nothing Then
                    mLastTS = xnRoot.Attributes.GetNamedItem("latestChange").Value
                    bLastDocument = (xnRoot.Attributes.GetNamedItem("includesLatest").Value = "YES")
                Else
                    ReceiveCostReports = False : WriteLog("RpcStruct basename is not CostReportExportResponse", False) : Return False
                End If

                'Get the file content
                Dim xnvat As XmlNode
                ' Returns the first E_CostReport element, which must be in no namespace.
                xnvat = xmlDoc.SelectSingleNode("//E_CostReport", xnsManager)
                If Not xnvat Is Nothing Then
                    'Read the file contents
                    mBody = xnvat.OuterXml
                Else
                    ReceiveCostReports = False : WriteLog("RpcResult basename is not E_CostReport", False)
                    ' Overwrites the raw reply, so after this branch Result shows this text
                    ' instead of the server response.
                    mResult = "No invoices to return"
                End If
            Catch e As Exception
                WriteLog("Exception occured:" & e.Message, False)
                ReceiveCostReports = False
            End Try
        End If


    End Function

    ''' <summary>
    ''' Requests the attachment of one invoice (onlyInvoice="YES", startIndex="1") and returns the
    ''' whole InvoiceAttachment element, tags included, in mBody; InvoiceID is inserted without
    ''' escaping.
    ''' </summary>
    Public Function GetPDF(ByRef mBody As String, ByVal InvoiceID As String) As Boolean Implements SOAPInterface.GetPDF
        'Build soap request
        Dim sReq As String = CreateSOAPHeader()
        sReq = sReq & "<erp:InvoiceAttachmentRequest onlyInvoice=""YES"" startIndex=""1"" authPhrase=""" & AuthPhrase & """>"
        sReq = sReq & "<erp:invoiceId>" & InvoiceID & "</erp:invoiceId>"
        sReq = sReq & "</erp:InvoiceAttachmentRequest></soap:Body></soap:Envelope>"

        GetPDF = False

        If SendRequest(sReq) Then
            GetPDF = True
            WriteLog("SOAP ack OK", True)
            Dim xmlDoc As XmlDocument = New XmlDocument
            Try
                xmlDoc.LoadXml(mResult)
                Dim xnsManager As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                xnsManager.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xnsManager.AddNamespace("erp", "http://e-arvetekeskus.eu/erp")

                'Check that the attachment is present
                Dim xnAttachment As XmlNode
                ' InvoiceAttachment is matched only as an element in no namespace; if it is
                ' absent, the method logs and returns False.
                xnAttachment = xmlDoc.SelectSingleNode("//InvoiceAttachment", xnsManager)
                If Not xnAttachment Is Nothing Then
                Else
                    GetPDF = False : WriteLog("RpcStruct basename is not InvoiceAttachment", False) : Return False
                End If

                'Get the file content
                xnAttachment = xmlDoc.SelectSingleNode("//InvoiceAttachment", xnsManager)
                ' OuterXml keeps the wrapping element, so the caller must pull the file content
                ' out of it.
                If Not xnAttachment Is Nothing Then
                    'Read the file contents
                    mBody = xnAttachment.OuterXml
                Else
                    GetPDF = False : WriteLog("RpcResult basename is not InvoiceAttachment", False)
                End If
            Catch e As Exception
                WriteLog("Exception occured:" & e.Message, False)
                GetPDF = False
            End Try
        End If
    End Function
End Class
