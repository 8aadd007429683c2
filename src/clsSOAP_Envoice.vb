' Builds SOAP envelopes for an e-invoice web service as plain strings, posts them over HTTP and
' exposes the reply through Result, LastTS and LastDocument. Each public operation starts from
' CreateSOAPHeader, appends one request element that carries AuthPhrase, closes the envelope and
' passes the text to SendRequest, the only method that touches the network and the main writer of
' mResult. The export methods then parse mResult and update mLastTS and bLastDocument for the
' caller to read afterwards. URL and AuthPhrase must be set before any call, and Since before the
' export calls. Option Compare Text makes every = string test below case-insensitive.
Option Compare Text
Option Explicit On

Imports System.ServiceModel
Imports System.Xml
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.SAFEInvoiceImpExpNET
Imports System.Text


Friend Class clsSOAP_Envoice
    Implements SOAPInterface
    ''' <summary>
    ''' Milliseconds handed to HttpWebRequest.Timeout on each request; 300000 is five minutes, and
    ''' only the HttpTimeout setter changes it.
    ''' </summary>
    Private HTTP_TIMEOUT As Integer = 300000

    ''' <summary>
    ''' After a successful send this holds the raw response body; after a failure it holds an error
    ''' message or fault text. Every SendRequest call overwrites it, and ReceiveCostReports can
    ''' replace it afterwards.
    ''' </summary>
    Private mResult As String
    ''' <summary>
    ''' Set only when an export response element is found, so after a failed call it keeps the value
    ''' from the previous successful one.
    ''' </summary>
    Private bLastDocument As Boolean
    Private mLastTS As String

    Private WithEvents mInstanceContext As InstanceContext

#Region "Implementing SOAPInterface"

    Public Property AuthPhrase As String Implements SOAPInterface.AuthPhrase
    ''' <summary>
    ''' CreateHttp runs before any Try in SendRequest, so an empty or malformed URL throws straight
    ''' to the caller instead of returning False.
    ''' </summary>
    Public Property URL As String Implements SOAPInterface.URL
    ''' <summary>
    ''' Read by the export methods; ReceiveCostReports slices it by character position, so it
    ''' expects a DD.MM.YYYY hh:mm:ss layout.
    ''' </summary>
    Public Property Since As String Implements SOAPInterface.Since

    Public ReadOnly Property Result As String Implements SOAPInterface.Result
        Get
            Return mResult
        End Get
    End Property

    Public Property HttpTimeout As Integer Implements SOAPInterface.HttpTimeout
        Get
            Return HTTP_TIMEOUT
        End Get
        Set(value As Integer)
            ' Zero or negative values are ignored, so setting 0 leaves the timeout at its previous
            ' value, for example 300000.
            If value > 0 Then
                HTTP_TIMEOUT = value
            End If
        End Set
    End Property

    Public ReadOnly Property LastDocument As Boolean Implements SOAPInterface.LastDocument
        Get
            Return bLastDocument
        End Get
    End Property

    Public ReadOnly Property LastTS As String Implements SOAPInterface.LastTS
        Get
            Return mLastTS
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns everything up to and including the opening soap:Body tag, with an empty header and
    ''' the erp prefix declared. Each caller must append exactly one request element and then close
    ''' Body and Envelope, or LoadXml in SendRequest rejects the text.
    ''' </summary>
    Private Function CreateSOAPHeader() As String

        CreateSOAPHeader = "<?xml version=""1.0"" encoding=""utf-8""?>" +
            "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" " +
            "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" " +
            "xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" " +
            "xmlns:erp=""http://envoice.ee/api"">" +
            "<soap:Header></soap:Header>" +
            "<soap:Body>"
    End Function

    ''' <summary>
    ''' Returns True only when the server answered with a success status and the body was read into
    ''' mResult. Every failure after request creation is caught and turned into False, with the
    ''' reason left in mResult.
    ''' </summary>
    Private Function SendRequest(sXMLRequest As String) As Boolean
        ' Create a request using a URL that can receive a post.
        Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.CreateHttp(URL)
        request.Headers.Add("SOAP:Action")
        request.ContentType = "text/xml;charset=""UTF-8"""
        request.Accept = "text/xml"
        request.Method = "POST"
        request.Timeout = HTTP_TIMEOUT
        ' Parsing happens before the request stream is opened, so text that is not well-formed XML
        ' fails with the parser message and no connection is made.
        Dim xmlDoc As New XmlDocument()
        Try
            xmlDoc.LoadXml(sXMLRequest)
        Catch ex As Exception
            mResult = ex.Message
            SendRequest = False
            Exit Function
        End Try
        ' GetRequestStream sits inside the Try, so connection failures here give a False result
        ' with mResult set, as a failed response does.
        Try
            Using stream As System.IO.Stream = request.GetRequestStream()
                ' The parsed document is serialized again here, so the bytes sent are
                ' XmlDocument's output rather than the original string.
                xmlDoc.Save(stream)
                stream.Close()
            End Using
            ' At this point we have a SOAP request wrapped in a XML document.

            SendRequest = False
            ' An HTTP error status, such as a 500 carrying a SOAP fault, makes GetResponse throw a
            ' WebException that is handled below.
            Dim response As System.Net.HttpWebResponse = request.GetResponse()
            Using reader As New System.IO.StreamReader(response.GetResponseStream())
                mResult = reader.ReadToEnd()
                reader.Close()
            End Using
            response.Close()
            SendRequest = True
        Catch exWeb As System.Net.WebException
            ' A WebException without a Response means no HTTP answer arrived, for example on a
            ' timeout or a failed connection, so only the exception text is available.
            If exWeb.Response Is Nothing Then
                mResult = exWeb.Message
            Else
                Using reader As New System.IO.StreamReader(exWeb.Response.GetResponseStream())
                    mResult = reader.ReadToEnd()
                    reader.Close()
                End Using
            End If
            ' Tries to reduce a fault body to its faultstring text. If the body is not XML or has
            ' no faultstring, the catch leaves mResult as the full body; for example, a fault
            ' containing <faultstring>Bad auth</faultstring> yields "Bad auth".
            Dim xmlFaultDoc As XmlDocument = New XmlDocument()
            Try
                xmlFaultDoc.LoadXml(mResult)
                Dim xmlNodeList As XmlNodeList = xmlFaultDoc.SelectNodes("//faultstring")
                If xmlNodeList.Count > 0 Then
                    mResult = xmlNodeList(0).InnerXml
                End If
            Catch
            End Try
        Catch exProt As System.Net.ProtocolViolationException
            mResult = exProt.Message
        Catch exOper As System.InvalidOperationException
            mResult = exOper.Message
        Catch exNotSupported As System.NotSupportedException
            mResult = exNotSupported.Message
        Catch ex As Exception
            mResult = ex.Message
        End Try

    End Function



    ''' <summary>
    ''' mBody goes in verbatim right after the opening EInvoiceRequest tag, followed by one
    ''' PdfAttachment element per dictionary entry. Neither ByRef argument is modified here.
    ''' </summary>
    Public Function SendInvoices(ByRef mBody As String, ByRef FileDic As Dictionary(Of String, String)) As Boolean Implements SOAPInterface.SendInvoices


        Dim CurrentFile As String
        Dim CurrentValue As String

        Dim strBody As String
        Dim bSuccess As Boolean

        strBody = CreateSOAPHeader()
        strBody += "<erp:EInvoiceRequest authPhrase=""" & AuthPhrase & """>" + mBody

        ' A Nothing or empty dictionary sends the request without any attachment elements.
        If Not FileDic Is Nothing Then

            ' Each key becomes the invoiceId attribute and each value the element content, in
            ' dictionary enumeration order; an entry ("A1", "xyz") produces <erp:PdfAttachment
            ' invoiceId="A1">xyz</erp:PdfAttachment>.
            For Each CurrentFile In FileDic.Keys
                CurrentValue = FileDic.Item(CurrentFile)

                strBody = strBody & "<erp:PdfAttachment invoiceId=""" & CurrentFile & """>"
                strBody = strBody & CurrentValue & "</erp:PdfAttachment>"

            Next CurrentFile

        End If


        strBody = strBody + "</erp:EInvoiceRequest></soap:Body></soap:Envelope>"

        bSuccess = False
        ' Nothing is logged on failure; the reason is available through Result.
        If SendRequest(strBody) = True Then
            bSuccess = True
            Globals.WriteLog("SOAP ack OK", True)
        End If

        SendInvoices = bSuccess
    End Function

    ''' <summary>
    ''' Each key is an invoice id and each value the ERP document number sent for it. InvoiceDic
    ''' must not be Nothing because the loop enumerates it unguarded; an empty dictionary sends a
    ''' request with no RegisteredInvoice elements.
    ''' </summary>
    Public Function SendRegisteredInvoices(ByRef InvoiceDic As Dictionary(Of String, String)) As Boolean Implements SOAPInterface.SendRegisteredInvoices

        Dim CurrentFile As String
        Dim CurrentValue As String
        Dim strBody As String
        Dim bSuccess As Boolean

        strBody = CreateSOAPHeader()
        strBody += "<erp:BuyInvoiceRegisteredRequest authPhrase=""" & AuthPhrase & """>"

        For Each CurrentFile In InvoiceDic.Keys

            CurrentValue = InvoiceDic.Item(CurrentFile)
            strBody = strBody & "<erp:RegisteredInvoice invoiceId=""" & CurrentFile & """><erp:ErpDocumentNumber>" & CurrentValue & "</erp:ErpDocumentNumber>"
            strBody = strBody & "</erp:RegisteredInvoice>"
        Next CurrentFile

        strBody = strBody + "</erp:BuyInvoiceRegisteredRequest></soap:Body></soap:Envelope>"

        bSuccess = False
        If SendRequest(strBody) = True Then
            Globals.WriteLog("Invoices registered", True)
            bSuccess = True
        End If

        SendRegisteredInvoices = bSuccess
    End Function

    ''' <summary>
    ''' Sends one master-data registry of the kind named by SAFType, with format AXAPTA, replace
    ''' YES when Replace_Renamed is True (else NO) and parse YES.
    ''' </summary>
    Public Function SendRegisters(ByRef mBody As String,
                                  ByRef SAFType As String,
                                  ByRef Replace_Renamed As Boolean) As Boolean Implements SOAPInterface.SendRegisters

        Dim strBody As String
        Dim strBaseName As String
        Dim bSuccess As Boolean

        strBody = CreateSOAPHeader()
        ' Because of Option Compare Text, "braccount" matches too, and any value not listed,
        ' including an empty string, falls through to DimensionsRequest.
        If SAFType = "BRAccount" Then
            strBaseName = "AccountRegistryRequest"
        ElseIf SAFType = "GRCompany" Then
            strBaseName = "ContactRegistryRequest"
        ElseIf SAFType = "GRArticle" Then
            strBaseName = "ItemRegistryRequest"
        ElseIf SAFType = "GRUnit" Then
            strBaseName = "UnitRegistryRequest"
        Else
            strBaseName = "DimensionsRequest"
        End If

        strBody = strBody & "<erp:" & strBaseName
        strBody = strBody & " format=""AXAPTA"" replace=""" & If(Replace_Renamed, "YES", "NO") & """ parse=""YES"" authPhrase=""" & AuthPhrase & """>" + mBody
        strBody = strBody & "</erp:" & strBaseName & "></soap:Body></soap:Envelope>"

        bSuccess = False
        If SendRequest(strBody) = True Then
            bSuccess = True
            Globals.WriteLog("SOAP ack OK", True)
        End If

        SendRegisters = bSuccess
    End Function

    ''' <summary>
    ''' Returns True only when the send succeeded, the response has a SaleInvoiceExportResponse
    ''' element in the erp namespace, and an erp E_Invoice element is found. In that case mBody is
    ''' replaced with the invoice XML. LastTS and LastDocument are updated whenever the response
    ''' element is found, even if E_Invoice is then missing.
    ''' </summary>
    Public Function ReceiveSaleInvoices(ByRef mBody As String, ByVal EAKFormat As String) As Boolean Implements SOAPInterface.ReceiveSaleInvoices
        Dim strxmlFormat As String
        Dim strBody As String
        Dim bSuccess As Boolean

        strBody = CreateSOAPHeader()

        Dim xmlDoc As XmlDocument
        Dim xmlNamespaceManager As XmlNamespaceManager
        Dim xmlNode As XmlNode

        ' An empty EAKFormat selects the first format attribute and "1.2" selects E_INV_1_2; any
        ' other value sends no format attribute at all.
        If EAKFormat = "" Then
            strxmlFormat = "format=""AXAPTA"""
        ElseIf EAKFormat = "1.2" Then
            strxmlFormat = "format=""E_INV_1_2"""
        Else
            strxmlFormat = ""
        End If

        ' The pattern asks Vb6Format for day-month-year followed by hours, minutes and seconds,
        ' with NN meaning minutes.
        strBody = strBody & "<erp:SaleInvoiceExportRequest since=""" & Vb6Format(Since, "DD-MM-YYYY HH:NN:SS") & """ " & strxmlFormat & " authPhrase=""" & AuthPhrase & """>" + mBody
        strBody = strBody + "</erp:SaleInvoiceExportRequest></soap:Body></soap:Envelope>"

        bSuccess = False
        If SendRequest(strBody) = True Then
            bSuccess = True
            Globals.WriteLog("SOAP ack OK", True)
            xmlDoc = New XmlDocument()
            Try
                xmlDoc.LoadXml(mResult)
                xmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                xmlNamespaceManager.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlNamespaceManager.AddNamespace("erp", "http://envoice.ee/api")
                xmlNode = xmlDoc.SelectSingleNode("//erp:SaleInvoiceExportResponse", xmlNamespaceManager)
                If Not xmlNode Is Nothing Then
                    ' GetNamedItem returns Nothing for a missing attribute, and .Value then throws
                    ' into the Catch below, which sets the result to False. If only includesLatest
                    ' is missing, mLastTS has already been updated.
                    mLastTS = xmlNode.Attributes.GetNamedItem("latestChange").Value
                    ' The "YES" comparison is case-insensitive under Option Compare Text.
                    bLastDocument = (xmlNode.Attributes.GetNamedItem("includesLatest").Value = "YES")
                Else
                    ' This path leaves through Exit Function with False, so mResult still holds
                    ' the full response text.
                    bSuccess = False
                    Globals.WriteLog("RpcStruct basename is not SaleInvoiceExportResponse", False)
                    ReceiveSaleInvoices = False
                    Exit Function
                End If
                xmlNode = xmlDoc.SelectSingleNode("//erp:E_Invoice", xmlNamespaceManager)
                If Not xmlNode Is Nothing Then
                    ' OuterXml repeats the default namespace declaration on the element. Removing
                    ' that exact attribute text gives callers markup without the namespace; any
                    ' differently written declaration stays in place.
                    mBody = xmlNode.OuterXml
                    mBody = Replace(mBody, "xmlns=""http://envoice.ee/api""", "")
                Else
                    bSuccess = False
                    Globals.WriteLog("RpcResult basename is not E_Invoice", False)
                End If



            Catch ex As Exception
                Globals.WriteLog("Exception occured:" & ex.Message, False)
                bSuccess = False
            End Try

        End If


        ReceiveSaleInvoices = bSuccess
    End Function
    ''' <summary>
    ''' Works the same way as ReceiveSaleInvoices, including the format choice and the effect on
    ''' LastTS and LastDocument, but for BuyInvoiceExportRequest and its response.
    ''' </summary>
    Public Function ReceiveInvoices(ByRef mBody As String, ByVal EAKFormat As String) As Boolean Implements SOAPInterface.ReceiveInvoices
        Dim strxmlFormat As String
        Dim strBody As String
        Dim bSuccess As Boolean

        strBody = CreateSOAPHeader()

        Dim xmlDoc As XmlDocument
        Dim xmlNamespaceManager As XmlNamespaceManager
        Dim xmlNode As XmlNode

        If EAKFormat = "" Then
            strxmlFormat = "format=""AXAPTA"""
        ElseIf EAKFormat = "1.2" Then
            strxmlFormat = "format=""E_INV_1_2"""
        Else
            strxmlFormat = ""
        End If

        strBody = strBody & "<erp:BuyInvoiceExportRequest since=""" & Vb6Format(Since, "DD-MM-YYYY HH:NN:SS") & """ " & strxmlFormat & " authPhrase=""" & AuthPhrase & """>" + mBody
        strBody = strBody + "</erp:BuyInvoiceExportRequest></soap:Body></soap:Envelope>"

        bSuccess = False
        If SendRequest(strBody) = True Then
            bSuccess = True
            Globals.WriteLog("SOAP ack OK", True)
            xmlDoc = New XmlDocument()
            Try
                xmlDoc.LoadXml(mResult)
                xmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                xmlNamespaceManager.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlNamespaceManager.AddNamespace("erp", "http://envoice.ee/api")
                xmlNode = xmlDoc.SelectSingleNode("//erp:BuyInvoiceExportResponse", xmlNamespaceManager)
                If Not xmlNode Is Nothing Then
                    mLastTS = xmlNode.Attributes.GetNamedItem("latestChange").Value
                    bLastDocument = (xmlNode.Attributes.GetNamedItem("includesLatest").Value = "YES")
                Else
                    bSuccess = False
                    Globals.WriteLog("RpcStruct basename is not BuyInvoiceExportResponse", False)
                    ReceiveInvoices = False
                    Exit Function
                End If
                xmlNode = xmlDoc.SelectSingleNode("//erp:E_Invoice", xmlNamespaceManager)
                If Not xmlNode Is Nothing Then
                    mBody = xmlNode.OuterXml
                    mBody = Replace(mBody, "xmlns=""http://envoice.ee/api""", "")
                Else
                    bSuccess = False
                    Globals.WriteLog("RpcResult basename is not E_Invoice", False)
                End If



            Catch ex As Exception
                Globals.WriteLog("Exception occured:" & ex.Message, False)
                bSuccess = False
            End Try

        End If


        ReceiveInvoices = bSuccess
    End Function

    ''' <summary>
    ''' Sends the cost-report export request with no format attribute and mBody appended after the
    ''' opening tag. On success mBody receives the first E_CostReport element and LastTS and
    ''' LastDocument are updated as in the invoice exports.
    ''' </summary>
    Public Function ReceiveCostReports(ByRef mBody As String) As Boolean Implements SOAPInterface.ReceiveCostReports
        Dim strxmlFormat As String
        Dim strDay As String
        Dim strMonth As String
        Dim strYear As String
        Dim strHour As String
        Dim strBody As String
        Dim bSuccess As Boolean

        strBody = CreateSOAPHeader()

        strxmlFormat = ""

        Dim xmlDoc As XmlDocument
        Dim xmlNamespaceManager As XmlNamespaceManager
        Dim xmlNode As XmlNode


        ' The shortened value is stored back into the Since property itself, so callers see the
        ' changed value after this call.
        If InStr(Since, ".") > 0 AndAlso InStr(Since, "+") > 0 Then
            Since = Left(Since, InStr(Since, ".") - 1)
        End If
        ' Since is read by position: characters 1-2 as the day, 4-5 as the month and 7-10 as the
        ' year, so DD.MM.YYYY hh:mm:ss becomes YYYY-MM-DDThh:mm:ss in the request.
        strDay = Left(Since, 2)
        strMonth = Mid(Since, 4, 2)
        strYear = Mid(Since, 7, 4)
        strHour = Vb6Format(Since, "HH:NN:SS")

        strBody = strBody & "<erp:CostReportExportRequest since=""" & strYear & "-" & strMonth & "-" & strDay & "T" & strHour & """ " & strxmlFormat & " authPhrase=""" & AuthPhrase & """>" + mBody
        strBody = strBody + "</erp:CostReportExportRequest></soap:Body></soap:Envelope>"

        bSuccess = False
        If SendRequest(strBody) = True Then
            bSuccess = True
            Globals.WriteLog("SOAP ack OK", True)
            xmlDoc = New XmlDocument()
            Try
                xmlDoc.LoadXml(mResult)
                xmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                xmlNamespaceManager.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlNamespaceManager.AddNamespace("erp", "http://envoice.ee/api")
                xmlNode = xmlDoc.SelectSingleNode("//erp:CostReportExportResponse", xmlNamespaceManager)
                If Not xmlNode Is Nothing Then
                    mLastTS = xmlNode.Attributes.GetNamedItem("latestChange").Value
                    bLastDocument = (xmlNode.Attributes.GetNamedItem("includesLatest").Value = "YES")
                Else
                    bSuccess = False
                    Globals.WriteLog("RpcStruct basename is not CostReportExportResponse", False)
                    ReceiveCostReports = False
                    Exit Function
                End If
                ' The query has no prefix, so it matches only an E_CostReport element that has no
                ' namespace, unlike the erp-qualified E_Invoice queries.
                xmlNode = xmlDoc.SelectSingleNode("//E_CostReport", xmlNamespaceManager)
                If Not xmlNode Is Nothing Then
                    mBody = xmlNode.OuterXml
                Else
                    bSuccess = False
                    Globals.WriteLog("RpcResult basename is not E_CostReport", False)
                    ' Replaces the raw response in Result with this text; LastTS and LastDocument
                    ' were still updated above.
                    mResult = "No invoices to return"
                End If



            Catch ex As Exception
                Globals.WriteLog("Exception occured:" & ex.Message, False)
                bSuccess = False
            End Try

        End If


        ReceiveCostReports = bSuccess
    End Function


    ''' <summary>
    ''' Asks for the attachments of a single invoice, with onlyInvoice YES and startIndex 1. On
    ''' success mBody receives the OuterXml of the first InvoiceAttachment element found.
    ''' </summary>
    Public Function GetPDF(ByRef mBody As String, InvoiceID As String) As Boolean Implements SOAPInterface.GetPDF
        Dim strBody As String
        Dim bSuccess As Boolean

        Dim xmlDoc As XmlDocument
        Dim xmlNamespaceManager As XmlNamespaceManager
        Dim xmlNode As XmlNode

        strBody = CreateSOAPHeader()



        strBody = strBody & "<erp:InvoiceAttachmentRequest onlyInvoice=""YES"" startIndex=""1"" authPhrase=""" & AuthPhrase & """>"
        strBody = strBody & "<erp:invoiceId>" & InvoiceID & "</erp:invoiceId>"
        strBody = strBody + "</erp:InvoiceAttachmentRequest></soap:Body></soap:Envelope>"

        bSuccess = False
        If SendRequest(strBody) = True Then
            bSuccess = True
            Globals.WriteLog("SOAP ack OK", True)
            xmlDoc = New XmlDocument()
            Try
                xmlDoc.LoadXml(mResult)
                xmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                xmlNamespaceManager.AddNamespace("SOAP:ENV", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlNamespaceManager.AddNamespace("erp", "http://envoice.ee/api")
                ' The query is unprefixed, so the attachment element must have no namespace; if
                ' none is found, Exit Function returns False and mResult keeps the full response.
                xmlNode = xmlDoc.SelectSingleNode("//InvoiceAttachment", xmlNamespaceManager)
                If Not xmlNode Is Nothing Then
                Else
                    bSuccess = False
                    Globals.WriteLog("RpcStruct basename is not InvoiceAttachment", False)
                    GetPDF = False
                    Exit Function
                End If
                xmlNode = xmlDoc.SelectSingleNode("//InvoiceAttachment", xmlNamespaceManager)
                If Not xmlNode Is Nothing Then
                    mBody = xmlNode.OuterXml
                Else
                    bSuccess = False
                    Globals.WriteLog("RpcResult basename is not InvoiceAttachment", False)
                End If



            Catch ex As Exception
                Globals.WriteLog("Exception occured:" & ex.Message, False)
                bSuccess = False
            End Try

        End If

        GetPDF = bSuccess
    End Function

    ''' <summary>
    ''' All fields start at their declared defaults, so the timeout begins at 300000 ms and URL,
    ''' AuthPhrase and Since start as Nothing.
    ''' </summary>
    Public Sub New()
    End Sub


End Class
