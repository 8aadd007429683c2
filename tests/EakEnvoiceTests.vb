''' <summary>The EAK and Envoice jobs against the stand-in server, and the rules they rest on.</summary>
Public Class EakEnvoiceTests

    <Fact>
    Public Sub EAKInvExpSendsInvoicesWithPdfs()
        Using h As New Harness()
            ' The AddPdf user option is switched on so that this run is expected to upload a PDF
            ' beside each invoice XML, which the pdf-folder assertion below checks.
            h.Sql("update safuseroption set value='1' where name='AddPdf'")
            Dim messages = h.Run("EAKInvExp", "SDInvoice", "1,2")
            Assert.Contains("Data successfully sent", messages)
            ' Substring(15) drops the first 15 characters of each held name, so only the part
            ' ending in the invoice id and ".xml" is compared. Both lists are sorted because
            ' Directory.GetFiles gives no fixed order.
            Assert.Equal({"1.xml", "2.xml"}, h.Held("eak", "sale").Select(Function(f) f.Substring(15)).OrderBy(Function(f) f))
            Assert.Equal({"1.pdf", "2.pdf"}, h.Held("eak", "pdf").OrderBy(Function(f) f))
            ' The local Sent folder is expected to hold one file per invoice here; compare Fitek,
            ' where one batch of two invoices leaves a single file.
            Assert.Equal(2, h.Files("EAK", "Sent").Length)
            ' The timestamp test is a string comparison. A send time written by the export sorts
            ' above '2000', while an unset value such as '1899-12-30T00:00:00' (see the
            ' failing-service test) sorts below it and is not counted.
            Assert.Equal(2, h.Sql("select * from sdinvoice where einvoicesendstatus='OK' and einvoicesentts > '2000'").Count)
            ' One log row is expected per invoice, not one per batch.
            Assert.Equal(2, h.Sql("select * from saflog where description='EAK: Invoices successfully sent'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub NotesOfOneInvoiceShareItsPdf()
        Using h As New Harness()
            h.Sql("update safuseroption set value='1' where name='AddPdf'")
            ' Note 13 is inserted beside the seeded note 11 so that one export run carries two
            ' consignment notes.
            h.Sql("insert into sdconsignmd values (13, 'S-13', '2026-12-06', 2, 1, 40.00)")
            Assert.Contains("Data successfully sent", h.Run("EAKInvExp", "SDConsignmD", "11,13"))
            ' With AddPdf on, each operator must still hold exactly one sale file per note: two
            ' notes give two files.
            Assert.Equal(2, h.Held("eak", "sale").Length)
            Assert.Contains("Data successfully sent", h.Run("FitekInvExp", "SDConsignmD", "11,13"))
            Assert.Equal(2, h.Held("fitek", "sale").Length)
        End Using
    End Sub

    <Fact>
    Public Sub EnvoiceInvExpSendsAConsignmentNoteAndMarksItsInvoice()
        Using h As New Harness()
            ' The argument 11 is a consignment note id. The assertion on sdinvoice row 1 shows
            ' that sending the note sets the send status on an invoice row.
            Assert.Contains("Data successfully sent", h.Run("EnvoiceInvExp", "SDConsignmD", "11"))
            Assert.Single(h.Held("envoice", "sale"))
            Assert.Equal("OK", h.Sql("select einvoicesendstatus from sdinvoice where id=1")(0)("einvoicesendstatus"))
            Assert.Single(h.Files("Envoice", "Sent"))
        End Using
    End Sub

    <Fact>
    Public Sub EAKInvImpImportsTwoPagesAndConfirmsThem()
        Using h As New Harness()
            ' Three purchase invoices are placed in the server's eak/buy folder before the import
            ' runs.
            For i As Integer = 1 To 3
                h.Put("eak", "buy", "p" & i & ".xml", Harness.Purchase("EAK-" & i, "P-" & i))
            Next
            h.Run("EAKInvImp", "PDInvoice", "EAKUsername=10000001")
            Dim rows = h.Sql("select * from pdinvoice order by invoiceid")
            Assert.Equal({"EAK-1", "EAK-2", "EAK-3"}, rows.Select(Function(r) CStr(r("invoiceid"))))
            Assert.All(rows, Sub(r) Assert.Equal(5L, r("idgrcompany")))
            ' Three invoices arrive as two pages (2 + 1), and each page leaves one file in the
            ' local Imported folder.
            Assert.Equal(2, h.Files("EAK", "Imported").Length)
            Dim registered = File.ReadAllLines(Path.Combine(h.ServerData, "eak", "registered.txt"))
            ' The confirmation file must hold one "invoiceid;id" line per imported row, in the
            ' same order as the rows sorted by invoiceid. It pairs each service id with the new
            ' local id.
            Assert.Equal(rows.Select(Function(r) r("invoiceid") & ";" & r("id")), registered)
            ' In LIKE each underscore matches one character, so this checks the stored date has
            ' the shape dd-dd-dddd dd:dd:dd, the same shape as the "Documents since" message.
            Assert.Single(h.Sql("select * from safuseroption where name='EAKLastImportDate' and value like '__-__-____ __:__:__'"))
        End Using
    End Sub

    <Fact>
    Public Sub EnvoiceInvImpImportsFromTheEnvoiceNamespace()
        Using h As New Harness()
            h.Put("envoice", "buy", "p.xml", Harness.Purchase("ENV-1", "P-1"))
            h.Run("EnvoiceInvImp", "PDInvoice")
            ' The invoiceId attribute becomes invoiceid and the InvoiceNumber element becomes
            ' sourcedocno.
            Assert.Single(h.Sql("select * from pdinvoice where invoiceid='ENV-1' and sourcedocno='P-1'"))
            Assert.Single(File.ReadAllLines(Path.Combine(h.ServerData, "envoice", "registered.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub EAKSaleInvImpImportsTheSentInvoices()
        Using h As New Harness()
            ' Invoice 2 is exported first so that the server holds it for the sale import that
            ' follows.
            h.Run("EAKInvExp", "SDInvoice", "2")
            h.Run("EAKSaleInvImp", "SDInvoice", "EAKUsername=10000001")
            Assert.Single(h.Sql("select * from sdinvoice where invoiceid='2' and sourcedocno='A-1002' and idgrcompany=2"))
            Assert.Single(h.Files("EAK", "Imported"))
        End Using
    End Sub

    <Fact>
    Public Sub EnvoiceSaleInvImpImportsTheSentInvoices()
        Using h As New Harness()
            h.Run("EnvoiceInvExp", "SDInvoice", "1")
            h.Run("EnvoiceSaleInvImp", "SDInvoice")
            Assert.Single(h.Sql("select * from sdinvoice where invoiceid='1' and sourcedocno='A-1001'"))
        End Using
    End Sub

    <Fact>
    Public Sub EAKCostRepImpImportsEveryBatch()
        Using h As New Harness()
            For i As Integer = 1 To 3
                ' The same Purchase builder is used with the E_CostReport root and a CostReport
                ' element.
                h.Put("eak", "cost", "c" & i & ".xml", Harness.Purchase("CR-" & i, "CR-" & i, "E_CostReport", "CostReport"))
            Next
            h.Run("EAKCostRepImp", "PDInvoice")
            Assert.Equal({"CR-1", "CR-2", "CR-3"}, h.Sql("select invoiceid from pdinvoice order by invoiceid").Select(Function(r) CStr(r("invoiceid"))))
            ' As with EAKInvImp, three reports come as two pages and leave two Imported files.
            Assert.Equal(2, h.Files("EAK", "Imported").Length)
        End Using
    End Sub

    <Fact>
    Public Sub EAKRegExpSendsARegister()
        Using h As New Harness()
            Assert.Contains("Data successfully sent", h.Run("EAKRegExp", "BRAccount"))
            ' Assert.Single both requires exactly one register file on the server and returns its
            ' name for reading.
            Dim sent = File.ReadAllText(Path.Combine(h.ServerData, "eak", "registers", Assert.Single(h.Held("eak", "registers"))))
            Assert.Contains("AccountPlanRequest", sent)
            Assert.Contains("<code>2000</code>", sent)
            Assert.Contains("replace=""YES""", sent)
            ' Sql binds Values by position, so the enum value passed first fills @p0. It is passed
            ' through CInt so the integer is compared.
            Assert.Equal(2, h.Sql("select * from saflog where saftype='BRAccount' and description='Registers successfully sent' and action=@p0", CInt(SAFLogActions.saAuditSend)).Count)
        End Using
    End Sub

    <Fact>
    Public Sub EnvoiceRegExpUsesEnvoiceRequestNames()
        Using h As New Harness()
            h.Run("EnvoiceRegExp", "GRArticle", "1")
            h.Run("EAKRegExp", "GRArticle", "1")
            ' The same article register is sent under a different request name per operator: an
            ' item registry for Envoice and a dimension registry for EAK.
            Assert.StartsWith("ItemRegistryRequest-", Assert.Single(h.Held("envoice", "registers")))
            Assert.StartsWith("DimensionRegistryRequest-", Assert.Single(h.Held("eak", "registers")))
            Dim sent = File.ReadAllText(Directory.GetFiles(Path.Combine(h.ServerData, "envoice", "registers"))(0))
            Assert.Contains("<code>ART1</code>", sent)
            Assert.Contains("replace=""YES""", sent)
        End Using
    End Sub

    <Fact>
    Public Sub EAKPDFImpWritesTheInvoicesPdf()
        Using h As New Harness()
            h.Put("eak", "pdf", "EAK-9.pdf", "%PDF-1.4 nine")
            Dim target = Path.Combine(h.Folder, "eak9.pdf")
            ' PDF jobs take no table argument, only Filename and InvoiceId as name=value
            ' arguments.
            h.Run("EAKPDFImp", "Filename=" & target, "InvoiceId=EAK-9")
            Assert.Equal("%PDF-1.4 nine", File.ReadAllText(target))
        End Using
    End Sub

    <Fact>
    Public Sub EnvoicePDFImpWritesTheInvoicesPdf()
        Using h As New Harness()
            h.Put("envoice", "pdf", "ENV-9.pdf", "%PDF-1.4 env")
            Dim target = Path.Combine(h.Folder, "env9.pdf")
            h.Run("EnvoicePDFImp", "Filename=" & target, "InvoiceId=ENV-9")
            Assert.Equal("%PDF-1.4 env", File.ReadAllText(target))
        End Using
    End Sub

    <Fact>
    Public Sub MissingPassPhraseOrUrlStopsBeforeTheService()
        Using h As New Harness()
            h.SetOption("EAKPassphrase", "")
            Assert.Contains("Passphrase is not defined", h.Run("EAKInvExp", "SDInvoice", "1"))
            h.SetOption("EnvoiceUrl", "")
            ' The EAK passphrase is still empty here, so this run shows the Envoice job checks its
            ' own URL option.
            Assert.Contains("URL is not defined", h.Run("EnvoiceInvImp", "PDInvoice"))
            ' Neither stopped run may reach the server or leave a file in the local Export folder.
            Assert.Empty(h.Held("eak", "sale"))
            Assert.Empty(h.Files("EAK", "Export"))
        End Using
    End Sub

    <Fact>
    Public Sub AFaultFromTheServiceFilesTheBatchAsAnError()
        ' The server is started with the passphrase "other", while the options keep "secret", so
        ' every call to it is refused.
        Using h As New Harness("other")
            Dim messages = h.Run("EAKInvExp", "SDInvoice", "1")
            Assert.Contains("Sending invoices failed | Authentication failed", messages)
            Assert.Single(h.Files("EAK", "ExpErrors"))
            Dim row = h.Sql("select * from sdinvoice where id=1")(0)
            ' A failed send leaves the timestamp at its unset value rather than writing a send
            ' time.
            Assert.Equal("1899-12-30T00:00:00", row("einvoicesentts"))
            Assert.Contains("Authentication failed", CStr(row("einvoicesendstatus")))
            Assert.Single(h.Sql("select * from saflog where description like 'EAK: Sending invoices failed%Authentication failed%'"))
            ' Nothing is expected to listen on loopback port 1, so this Envoice send fails on the
            ' connection rather than on a fault.
            h.SetOption("EnvoiceUrl", "http://127.0.0.1:1/envoice")
            Assert.Contains("Sending invoices failed", h.Run("EnvoiceInvExp", "SDInvoice", "2"))
            Assert.Single(h.Files("Envoice", "ExpErrors"))
            h.SetOption("EAKUrl", "http://127.0.0.1:1/eak")
            Assert.Contains("Sending registers failed", h.Run("EAKRegExp", "GRUnit"))
            ' The error file name is expected to contain the table name GRUnit, which tells it
            ' apart from the invoice error file already in ExpErrors.
            Assert.Single(h.Files("EAK", "ExpErrors").Where(Function(f) f.Contains("GRUnit")))
        End Using
    End Sub

    <Fact>
    Public Sub NothingNewIsReportedAsNoInvoicesSince()
        Using h As New Harness()
            ' With nothing waiting and no stored last-import date, each job reports its own
            ' default start date: 2000 for invoices, 2016 for cost reports.
            Assert.Contains("Documents since 01-01-2000 00:00:00", h.Run("EAKInvImp", "PDInvoice"))
            Assert.Contains("Documents since 01-01-2016 00:00:00", h.Run("EAKCostRepImp", "PDInvoice"))
        End Using
    End Sub

    <Fact>
    Public Sub AFileTheConverterRefusesGoesToImpErrors()
        Using h As New Harness()
            h.Put("eak", "buy", "p.xml", Harness.Purchase("EAK-1", "P-1"))
            ' An unknown table makes the conversion fail, so the file goes to ImpErrors and no
            ' confirmation is written back to the server.
            h.Run("EAKInvImp", "NoSuchTable")
            Assert.Single(h.Files("EAK", "ImpErrors"))
            Assert.Empty(h.Files("EAK", "Imported"))
            Assert.False(File.Exists(Path.Combine(h.ServerData, "eak", "registered.txt")))
        End Using
    End Sub

End Class
