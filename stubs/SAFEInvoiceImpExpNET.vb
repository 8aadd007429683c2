' Small working replacement of the host's e-invoice converter plug-in,
' Mellaria.SAF.SAFEInvoiceImpExpNET.DefaultPlugin (outside code). "EInvoiceExp" writes an E_Invoice
' XML of the selected rows, "EInvoiceImp" and "CostReportImp" insert the documents of a received
' file into the host's table named by SAFType and hand back "EAKInvoices", "RegisterExp" writes
' the selected register rows as XML. Each sets "EAKError" when it fails. It works on the stand-in
' host connection (SAFHost.vb).
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.VB6Helper

Namespace Mellaria.SAF.SAFEInvoiceImpExpNET

    Public Class DefaultPlugin
        Implements ISAFPluginNET

        Public Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.elangEST) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
            Select Case Name
                Case "EInvoiceExp" : Return New EInvoiceExp()
                Case "EInvoiceImp" : Return New EInvoiceImp("E_Invoice", "Invoice", "invoiceId")
                Case "CostReportImp" : Return New EInvoiceImp("E_CostReport", "CostReport", "reportId")
                Case "RegisterExp" : Return New RegisterExp()
            End Select
            Return Nothing
        End Function

        Public Function PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
            Return New HashSet(Of IPluginTypeInfoNET)
        End Function
    End Class

    Public MustInherit Class ConverterPlugin
        Implements ISAFImportExportNET

        Public Property Properties As ISAFParams = CreateParams() Implements ISAFImportExportNET.Properties
        Public Property IsNETPlugin As Boolean = True Implements ISAFImportExportNET.IsNETPlugin
        Public Property Mode As String Implements ISAFImportExportNET.Mode

        Public WriteOnly Property Callback As ISAFCallback Implements ISAFImportExportNET.Callback
            Set(ByVal value As ISAFCallback)
            End Set
        End Property

        Public ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
            Get
                Return "*.xml"
            End Get
        End Property

        Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
            Return True
        End Function

        Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
            Properties.ParamsValue("EAKError") = ""
            Try
                Dim host = DirectCast(SAFObject.SAFConnect, SAFHostConnect)
                Dim rows = host.Query(SAFHostConnect.Translate("select * from " & SAFObject.SAFType & " where " & Convert.ToString(Selection)))
                If rows.Count = 0 Then
                    Properties.ParamsValue("EAKError") = "No rows selected"
                Else
                    Write(host, SAFObject.SAFType, rows).Save(FileName)
                End If
            Catch ex As Exception
                Properties.ParamsValue("EAKError") = ex.Message
            End Try
            Return Nothing
        End Function

        Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
            Properties.ParamsValue("EAKError") = ""
            Try
                Read(DirectCast(SAFConnect, SAFHostConnect), XElement.Load(FileName))
            Catch ex As Exception
                Properties.ParamsValue("EAKError") = ex.Message
            End Try
            Return Nothing
        End Function

        Protected Overridable Function Write(ByVal Host As SAFHostConnect, ByVal SAFType As String, ByVal Rows As List(Of Dictionary(Of String, Object))) As XElement
            Throw New NotSupportedException("Export is not supported")
        End Function

        Protected Overridable Sub Read(ByVal Host As SAFHostConnect, ByVal Root As XElement)
            Throw New NotSupportedException("Import is not supported")
        End Sub
    End Class

    Public Class EInvoiceExp
        Inherits ConverterPlugin

        Private Shared Function Party(ByVal Name As String, ByVal Company As Dictionary(Of String, Object)) As XElement
            Return New XElement(Name, New XElement("Name", Convert.ToString(Company("name"))), New XElement("RegNumber", Convert.ToString(Company("regno"))))
        End Function

        Private Shared Function Company(ByVal Host As SAFHostConnect, ByVal ID As Object) As Dictionary(Of String, Object)
            Dim rows = Host.Query("select name, regno from grcompany where id=@p0", ID)
            Return If(rows.Count > 0, rows(0), New Dictionary(Of String, Object) From {{"name", ""}, {"regno", ""}})
        End Function

        Protected Overrides Function Write(ByVal Host As SAFHostConnect, ByVal SAFType As String, ByVal Rows As List(Of Dictionary(Of String, Object))) As XElement
            Dim seller = Company(Host, Host.GetOption(0, "Owner", "GRCompany", 0))
            Dim prefix As String = Convert.ToString(Properties.ParamsValue("InvoiceIDPrefix"))
            Dim root As New XElement("E_Invoice", New XElement("Header", New XElement("Date", Date.Today.ToString("yyyy-MM-dd")), New XElement("Version", "1.2")))
            Dim total As Decimal = 0
            For Each row In Rows
                Dim buyer = Company(Host, row("idgrcompany"))
                Dim sum As Decimal = Convert.ToDecimal(If(row("total"), 0))
                total += sum
                root.Add(New XElement("Invoice", New XAttribute("invoiceId", prefix & Convert.ToString(row("id"))),
                    New XAttribute("regNumber", Convert.ToString(buyer("regno"))), New XAttribute("sellerRegnumber", Convert.ToString(seller("regno"))),
                    New XElement("InvoiceParties", Party("SellerParty", seller), Party("BuyerParty", buyer)),
                    New XElement("InvoiceInformation", New XElement("Type", New XAttribute("type", "DEB")), New XElement("DocumentName", "Arve"),
                        New XElement("InvoiceNumber", Convert.ToString(row("sourcedocno"))), New XElement("InvoiceDate", Convert.ToString(row("docdate")))),
                    New XElement("InvoiceSumGroup", New XElement("TotalSum", sum.ToString("0.00", CultureInfo.InvariantCulture)), New XElement("Currency", "EUR"))))
            Next
            root.Add(New XElement("Footer", New XElement("TotalNumberInvoices", Rows.Count), New XElement("TotalAmount", total.ToString("0.00", CultureInfo.InvariantCulture))))
            Return root
        End Function
    End Class

    ''' <summary>Inserts each document of an E_Invoice (or E_CostReport) file into the SAFType's table.</summary>
    Public Class EInvoiceImp
        Inherits ConverterPlugin

        Private ReadOnly mRoot, mDocument, mIDName As String

        Public Sub New(ByVal RootName As String, ByVal DocumentName As String, ByVal IDName As String)
            mRoot = RootName : mDocument = DocumentName : mIDName = IDName
        End Sub

        Private Shared Function First(ByVal Element As XElement, ByVal ParamArray Names As String()) As String
            Dim found = Element.Descendants().FirstOrDefault(Function(e) Names.Contains(e.Name.LocalName))
            Return If(found Is Nothing, "", found.Value)
        End Function

        Protected Overrides Sub Read(ByVal Host As SAFHostConnect, ByVal Root As XElement)
            If Root.Name.LocalName <> mRoot Then Throw New InvalidDataException("The file is not an " & mRoot & " file")
            Dim table As String = Convert.ToString(Properties.ParamsValue("SAFType"))
            Dim party As String = If(mDocument = "CostReport", "Employee", If(String.Equals(table, "SDInvoice", StringComparison.OrdinalIgnoreCase), "BuyerParty", "SellerParty"))
            Dim docs As New Dictionary(Of String, String)
            For Each doc In Root.Elements(mDocument)
                Dim partyElement = doc.Descendants(party).FirstOrDefault()
                Dim regNo As String = If(partyElement Is Nothing, "", First(partyElement, "RegNumber"))
                Dim id As String = If(doc.Attribute(mIDName)?.Value, "")
                Dim newID As Integer = CInt(Host.Scalar("select ifnull(max(id), 0) + 1 from gdocument"))
                Host.Execute("insert into " & table & " (id, sourcedocno, docdate, idgrcompany, total, invoiceid) values (@p0, @p1, @p2, (select id from grcompany where regno=@p3 and regno<>''), @p4, @p5)",
                             newID, First(doc, "InvoiceNumber", "ReportNumber"), First(doc, "InvoiceDate", "ReportDate"), regNo,
                             Val(First(doc, "TotalSum")), id)
                docs(id) = CStr(newID)
            Next
            If docs.Count = 0 Then Throw New InvalidDataException("The file holds no " & mDocument)
            Properties.ParamsValue("EAKInvoices") = docs
        End Sub
    End Class

    Public Class RegisterExp
        Inherits ConverterPlugin

        Protected Overrides Function Write(ByVal Host As SAFHostConnect, ByVal SAFType As String, ByVal Rows As List(Of Dictionary(Of String, Object))) As XElement
            Dim root As New XElement("Register", New XAttribute("type", SAFType), New XAttribute("operator", Convert.ToString(Properties.ParamsValue("Operator"))))
            For Each row In Rows
                root.Add(New XElement("Item", row.Where(Function(kv) kv.Key <> "id").Select(Function(kv) New XElement(kv.Key, Convert.ToString(kv.Value)))))
            Next
            Return root
        End Function
    End Class

End Namespace
