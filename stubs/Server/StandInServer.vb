' Stand-in for the e-invoice operators' services, which can't be had: one small HTTP server on
' 127.0.0.1 only. /eak and /envoice speak the SOAP that src/clsSOAP_EAK.vb and
' src/clsSOAP_Envoice.vb send and parse; /fitek and /earveldaja speak the plain protocol of the
' replacement client libraries in stubs/. It keeps what it is sent in its data folder and serves
' what it holds there, paged by change time:
'   <data>/<service>/buy, cost   purchase invoices and cost reports put there (one XML file each)
'   <data>/<service>/sale        the invoices it was sent, one file per invoice id
'   <data>/<service>/pdf         <invoice id>.pdf, sent or put there
'   <data>/<service>/registers   the registers it was sent; registered.txt the ERP numbers
' A file's change time is the 14-digit stamp that the server puts before its name on first sight.
'
'   StandInServer.exe [port=8089] [data=serverdata] [pass=secret] [user=10000001] [page=2]
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Mellaria.SAF.StandIn

    Public Class StandInServer
        Implements IDisposable

        Private Shared ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Private Shared ReadOnly Services As New Dictionary(Of String, XNamespace) From {{"eak", "http://e-arvetekeskus.eu/erp"}, {"envoice", "http://envoice.ee/api"}}
        Private Shared ReadOnly Requests As New Dictionary(Of String, String()) From {
            {"eak", {"EInvoiceRequest", "BuyInvoiceRequest", "BuyInvoiceRegisteredRequest", "SaleInvoiceExportRequest", "CostReportExportRequest", "InvoiceAttachmentRequest", "AccountPlanRequest", "ClientRegistryRequest", "DimensionRegistryRequest"}},
            {"envoice", {"EInvoiceRequest", "BuyInvoiceExportRequest", "BuyInvoiceRegisteredRequest", "SaleInvoiceExportRequest", "CostReportExportRequest", "InvoiceAttachmentRequest", "AccountRegistryRequest", "ContactRegistryRequest", "ItemRegistryRequest", "UnitRegistryRequest", "DimensionsRequest"}}}
        Private Shared ReadOnly Channels As String() = {"Omniva", "OpusCapita", "RIK", "10584597", "Amphora"}

        Private ReadOnly mListener As New HttpListener()
        Public ReadOnly DataFolder As String
        Public ReadOnly PassPhrase As String
        Public ReadOnly UserName As String
        Public ReadOnly PageSize As Integer

        Public Sub New(ByVal Port As Integer, ByVal DataFolder As String, ByVal PassPhrase As String, ByVal UserName As String, ByVal PageSize As Integer)
            Me.DataFolder = Path.GetFullPath(DataFolder) : Me.PassPhrase = PassPhrase : Me.UserName = UserName : Me.PageSize = PageSize
            mListener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        End Sub

        Public Shared Sub Main(ByVal args As String())
            Dim s = args.Where(Function(a) a.Contains("=")).ToDictionary(Function(a) a.Substring(0, a.IndexOf("="c)), Function(a) a.Substring(a.IndexOf("="c) + 1), StringComparer.OrdinalIgnoreCase)
            Dim setting = Function(name As String, def As String) If(s.ContainsKey(name), s(name), def)
            Dim server As New StandInServer(CInt(setting("port", "8089")), setting("data", "serverdata"), setting("pass", "secret"), setting("user", "10000001"), CInt(setting("page", "2")))
            server.Start()
            Console.WriteLine("Stand-in server on " & server.mListener.Prefixes.First() & ", data in " & server.DataFolder)
            Thread.Sleep(Timeout.Infinite)
        End Sub

        Public Sub Start()
            mListener.Start()
            Dim worker As New Thread(AddressOf Listen) With {.IsBackground = True}
            worker.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mListener.Close()
        End Sub

        Private Sub Listen()
            While mListener.IsListening
                Dim ctx As HttpListenerContext
                Try
                    ctx = mListener.GetContext()
                Catch
                    Return
                End Try
                Dim status As Integer = 200, body As String
                Try
                    Dim parts = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
                    Dim input As String = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
                    If Services.ContainsKey(parts(0)) Then
                        body = Soap(parts(0), input, status)
                    ElseIf parts(0) = "fitek" Then
                        body = Fitek(parts.Last(), ctx.Request, input, status)
                    ElseIf parts(0) = "earveldaja" Then
                        body = EArveldaja(input)
                    Else
                        status = 404 : body = "No service at " & ctx.Request.Url.AbsolutePath
                    End If
                Catch ex As Exception
                    status = 500 : body = ex.Message
                End Try
                Dim bytes = Encoding.UTF8.GetBytes(body)
                ctx.Response.StatusCode = status
                ctx.Response.ContentType = "text/xml; charset=utf-8"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            End While
        End Sub

        Private Function Folder(ByVal Service As String, ByVal Name As String) As String
            Dim f = Path.Combine(DataFolder, Service, Name)
            Directory.CreateDirectory(f)
            Return f
        End Function

        Private Shared Function Stamp(ByVal FileName As String) As Date
            Return Date.ParseExact(Path.GetFileName(FileName).Substring(0, 14), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The folder's documents in change order; a new file gets a stamp later than all others.</summary>
        Private Shared Function Documents(ByVal Dir As String) As List(Of String)
            Dim isStamped = Function(f As String) Regex.IsMatch(Path.GetFileName(f), "^\d{14}-")
            Dim stamped = Directory.GetFiles(Dir, "*.xml").Where(isStamped).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
            Dim last As Date = If(stamped.Count > 0, Stamp(stamped.Last()), Date.MinValue)
            For Each f In Directory.GetFiles(Dir, "*.xml").Where(Function(x) Not isStamped(x)).OrderBy(Function(x) File.GetLastWriteTimeUtc(x)).ThenBy(Function(x) x)
                Dim now = Date.Now
                now = New Date(now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second)
                last = If(now > last, now, last.AddSeconds(1))
                Dim target = Path.Combine(Dir, last.ToString("yyyyMMddHHmmss") & "-" & Path.GetFileName(f))
                File.Move(f, target)
                stamped.Add(target)
            Next
            Return stamped
        End Function

        ''' <summary>Keeps a document under its id, replacing what was kept under that id before.</summary>
        Private Shared Sub Keep(ByVal Dir As String, ByVal ID As String, ByVal Document As XElement)
            For Each old In Directory.GetFiles(Dir, "*-" & Path.GetFileName(ID) & ".xml")
                File.Delete(old)
            Next
            Document.Save(Path.Combine(Dir, Path.GetFileName(ID) & ".xml"))
            Documents(Dir)
        End Sub

        ''' <summary>Keeps each invoice of an E_Invoice and each PDF under its invoice id; False when there is none.</summary>
        Private Function KeepSent(ByVal Service As String, ByVal EInvoice As XElement, ByVal Pdfs As IEnumerable(Of XElement)) As Boolean
            Dim invoices = If(EInvoice Is Nothing, New List(Of XElement), EInvoice.Elements("Invoice").ToList())
            If invoices.Count = 0 Then Return False
            For Each invoice In invoices
                Keep(Folder(Service, "sale"), CStr(invoice.Attribute("invoiceId")), New XElement("E_Invoice", EInvoice.Element("Header"), invoice))
            Next
            For Each pdf In Pdfs
                File.WriteAllBytes(Path.Combine(Folder(Service, "pdf"), Path.GetFileName(CStr(pdf.Attribute("invoiceId"))) & ".pdf"), Convert.FromBase64String(pdf.Value))
            Next
            Return True
        End Function

        ''' <summary>One root holding the documents of the given files, with the first file's header.</summary>
        Private Shared Function Merge(ByVal Files As IEnumerable(Of String), ByVal DocumentName As String) As XElement
            Dim roots = Files.Select(Function(f) XElement.Load(f)).ToList()
            Dim docs = roots.SelectMany(Function(r) r.Elements(DocumentName)).ToList()
            Return New XElement(roots(0).Name, roots(0).Element("Header"), docs, New XElement("Footer", New XElement("TotalNumberInvoices", docs.Count)))
        End Function

        Private Shared Function Envelope(ByVal Content As XElement) As String
            Return New XElement(SoapNs + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", SoapNs.NamespaceName), New XElement(SoapNs + "Body", Content)).ToString(SaveOptions.DisableFormatting)
        End Function

        Private Shared Function Fault(ByVal Text As String, ByRef Status As Integer) As String
            Status = 500
            Return Envelope(New XElement(SoapNs + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", Text)))
        End Function

        Private Function Soap(ByVal Service As String, ByVal Input As String, ByRef Status As Integer) As String
            Dim ns = Services(Service)
            Dim request = XElement.Parse(Input).Element(SoapNs + "Body").Elements().First()
            Dim op As String = request.Name.LocalName
            If request.Name.Namespace <> ns OrElse Not Requests(Service).Contains(op) Then Return Fault("Unknown request " & request.Name.ToString(), Status)
            If CStr(request.Attribute("authPhrase")) <> PassPhrase Then Return Fault("Authentication failed", Status)
            Dim response As New XElement(ns + If(op = "BuyInvoiceRequest", "BuyInvoicesResponse", op.Replace("Request", "Response")), New XAttribute(XNamespace.Xmlns + "erp", ns.NamespaceName))
            Select Case op
                Case "EInvoiceRequest"
                    If Not KeepSent(Service, request.Element("E_Invoice"), request.Elements(ns + "PdfAttachment")) Then Return Fault("No invoices in request", Status)
                    response.Add(New XAttribute("status", "OK"))
                Case "BuyInvoiceRequest", "BuyInvoiceExportRequest", "SaleInvoiceExportRequest", "CostReportExportRequest"
                    Dim cost As Boolean = op.StartsWith("Cost")
                    Dim since As Date = Date.ParseExact(CStr(request.Attribute("since")), {"dd-MM-yyyy HH:mm:ss", "yyyy-MM-ddTHH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
                    Dim newer = Documents(Folder(Service, If(cost, "cost", If(op.StartsWith("Sale"), "sale", "buy")))).Where(Function(f) Stamp(f) > since).ToList()
                    If newer.Count = 0 Then Return Fault("No invoices to return", Status)
                    Dim page = newer.Take(PageSize).ToList()
                    Dim content = Merge(page, If(cost, "CostReport", "Invoice"))
                    If Service = "envoice" AndAlso Not cost Then
                        For Each e In content.DescendantsAndSelf()
                            e.Name = ns + e.Name.LocalName
                        Next
                        content.Add(New XAttribute("xmlns", ns.NamespaceName))
                    End If
                    response.Add(New XAttribute("latestChange", Stamp(page.Last()).ToString("yyyy-MM-ddTHH:mm:ss")), New XAttribute("includesLatest", If(newer.Count <= PageSize, "YES", "NO")), content)
                Case "BuyInvoiceRegisteredRequest"
                    File.AppendAllLines(Path.Combine(Folder(Service, ""), "registered.txt"), request.Elements(ns + "RegisteredInvoice").Select(Function(r) CStr(r.Attribute("invoiceId")) & ";" & r.Element(ns + "ErpDocumentNumber").Value))
                    response.Add(New XAttribute("status", "OK"))
                Case "InvoiceAttachmentRequest"
                    Dim id As String = request.Element(ns + "invoiceId").Value
                    Dim pdf = Path.Combine(Folder(Service, "pdf"), Path.GetFileName(id) & ".pdf")
                    If Not File.Exists(pdf) Then Return Fault("No attachment for invoice " & id, Status)
                    response.Add(New XElement("InvoiceAttachment", New XAttribute("invoiceId", id), Convert.ToBase64String(File.ReadAllBytes(pdf))))
                Case Else
                    request.SetAttributeValue("authPhrase", Nothing)
                    request.Save(Path.Combine(Folder(Service, "registers"), op & "-" & Date.Now.ToString("yyyyMMddHHmmssfff") & ".xml"))
                    response.Add(New XAttribute("status", "OK"))
            End Select
            Return Envelope(response)
        End Function

        Private Shared Function Reply(ByVal Code As Integer, ByVal Message As String) As String
            Return New XElement("reply", New XElement("status", Code), New XElement("message", Message)).ToString(SaveOptions.DisableFormatting)
        End Function

        Private Function Fitek(ByVal Op As String, ByVal Request As HttpListenerRequest, ByVal Input As String, ByRef Status As Integer) As String
            Dim auth As String = If(Request.Headers("Authorization"), "")
            If auth <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(UserName & ":" & PassPhrase)) Then
                Status = 401
                Return "Wrong user name or password"
            End If
            Dim buy = Folder("fitek", "buy")
            Select Case Op
                Case "send"
                    Dim sent = XElement.Parse(Input)
                    Dim noBuyer = sent.Descendants("Invoice").FirstOrDefault(Function(i) CStr(i.Attribute("regNumber")) = "")
                    If noBuyer IsNot Nothing Then Return Reply(2, "Buyer registry code missing on invoice " & CStr(noBuyer.Attribute("invoiceId")))
                    If Not KeepSent("fitek", sent.Element("E_Invoice"), sent.Elements("attachment")) Then Return Reply(1, "No invoices in request")
                    Return Reply(0, sent.Descendants("Invoice").Count() & " invoices accepted")
                Case "count"
                    Return CStr(Directory.GetFiles(buy, "*.xml").Length)
                Case "buy"
                    Dim page = Documents(buy).Take(PageSize).ToList()
                    If page.Count = 0 Then Return ""
                    Dim content = Merge(page, "Invoice").ToString()
                    For Each f In page
                        File.Move(f, Path.Combine(Folder("fitek", "fetched"), Path.GetFileName(f)))
                    Next
                    Return content
                Case "externalids"
                    File.AppendAllLines(Path.Combine(Folder("fitek", ""), "registered.txt"), XElement.Parse(Input).Elements("id").Select(Function(e) CStr(e.Attribute("invoiceId")) & ";" & e.Value))
                    Return Reply(0, "OK")
                Case "pdf"
                    Dim id As String = Request.QueryString("invoiceId")
                    Dim pdf = Path.Combine(Folder("fitek", "pdf"), Path.GetFileName(id) & ".pdf")
                    If Not File.Exists(pdf) Then
                        Status = 404
                        Return "No attachment for invoice " & id
                    End If
                    Return New XElement("Attachments", New XElement("attachment", New XAttribute("type", "pdf"), Convert.ToBase64String(File.ReadAllBytes(pdf)))).ToString()
            End Select
            Status = 404
            Return "Unknown request " & Op
        End Function

        Private Function EArveldaja(ByVal Input As String) As String
            Dim req = XElement.Parse(Input)
            Dim id As String = Path.GetFileName(CStr(req.Attribute("invoiceId")))
            Dim xml As XElement
            Try
                xml = XElement.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(req.Element("xml").Value)).TrimStart(ChrW(&HFEFF)))
            Catch ex As Exception
                Return New XElement("reply", New XAttribute("status", "ERROR"), New XAttribute("message", "Invoice XML does not parse: " & ex.Message)).ToString()
            End Try
            Dim problem As String = ""
            If CStr(req.Attribute("partner")) = "" Then problem = "Partner registry code missing"
            If Not Channels.Contains(CStr(req.Attribute("channel"))) Then problem = "Unknown channel " & CStr(req.Attribute("channel"))
            If problem <> "" Then Return New XElement("reply", New XAttribute("status", "ERROR"), New XAttribute("message", problem)).ToString()
            Dim dir = Folder("earveldaja", "")
            xml.Save(Path.Combine(dir, id & ".xml"))
            If req.Element("pdf").Value <> "" Then File.WriteAllBytes(Path.Combine(dir, id & ".pdf"), Convert.FromBase64String(req.Element("pdf").Value))
            File.WriteAllText(Path.Combine(dir, id & ".txt"), String.Join(vbLf, req.Attributes().Select(Function(a) a.Name.LocalName & "=" & a.Value)))
            Return New XElement("reply", New XAttribute("status", "OK"), New XAttribute("message", "Invoice " & id & " forwarded to " & CStr(req.Attribute("channel")))).ToString()
        End Function

    End Class

End Namespace
