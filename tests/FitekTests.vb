''' <summary>The Fitek jobs against the stand-in server, and the rules they rest on.</summary>
Public Class FitekTests

    <Fact>
    Public Sub FitekInvExpSendsInvoices()
        Using h As New Harness()
            Assert.Contains("Data successfully sent", h.Run("FitekInvExp", "SDInvoice", "1,2"))
            Assert.Equal(2, h.Held("fitek", "sale").Length)
            ' The status is set on both invoice rows, as with EAK.
            Assert.Equal(2, h.Sql("select * from sdinvoice where einvoicesendstatus='OK'").Count)
            Assert.Equal(2, h.Sql("select * from saflog where description='Fitek: Invoices successfully sent'").Count)
            ' Unlike EAK, two invoices leave only one file in Sent, so the batch is kept as a
            ' single file.
            Assert.Single(h.Files("Fitek", "Sent"))
        End Using
    End Sub

    <Fact>
    Public Sub FitekInvImpImportsEveryWaitingBatchAndReportsTheIds()
        Using h As New Harness()
            For i As Integer = 1 To 3
                h.Put("fitek", "buy", "p" & i & ".xml", Harness.Purchase("FIT-" & i, "P-" & i))
            Next
            Assert.Contains("Data import finished", h.Run("FitekInvImp", "PDInvoice"))
            Dim rows = h.Sql("select * from pdinvoice order by invoiceid")
            Assert.Equal({"FIT-1", "FIT-2", "FIT-3"}, rows.Select(Function(r) CStr(r("invoiceid"))))
            ' Every imported row is reported back as "invoiceid;id", in invoiceid order.
            Assert.Equal(rows.Select(Function(r) r("invoiceid") & ";" & r("id")), File.ReadAllLines(Path.Combine(h.ServerData, "fitek", "registered.txt")))
            ' The server's buy folder must be emptied by the import, so the second run below finds
            ' nothing new.
            Assert.Empty(h.Held("fitek", "buy"))
            Assert.Contains("not yet avaliable in Fitek web service", h.Run("FitekInvImp", "PDInvoice"))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedIdReportStopsTheImport()
        Using h As New Harness()
            ' A directory named registered.txt keeps the server from writing the id report. The
            ' test then expects the import to report a receiving error.
            Directory.CreateDirectory(Path.Combine(h.ServerData, "fitek", "registered.txt"))
            h.Put("fitek", "buy", "p1.xml", Harness.Purchase("FIT-1", "P-1"))
            Assert.Contains("Receiving data error", h.Run("FitekInvImp", "PDInvoice"))
        End Using
    End Sub

    <Fact>
    Public Sub FitekPDFImpWritesTheInvoicesPdf()
        Using h As New Harness()
            h.Put("fitek", "pdf", "FIT-9.pdf", "%PDF-1.4 fitek")
            Dim target = Path.Combine(h.Folder, "fit9.pdf")
            h.Run("FitekPDFImp", "Filename=" & target, "InvoiceId=FIT-9")
            Assert.Equal("%PDF-1.4 fitek", File.ReadAllText(target))
            ' A second request for an invoice with no stored PDF must report the missing
            ' attachment instead of writing a file.
            Assert.Contains("No attachment for invoice FIT-8", h.Run("FitekPDFImp", "Filename=" & target, "InvoiceId=FIT-8"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingUserNameOrWrongPasswordFails()
        Using h As New Harness()
            ' A wrong passphrase is enough for the import to report wrong credentials.
            h.SetOption("FitekPassphrase", "wrong")
            Assert.Contains("Wrong user name or password", h.Run("FitekInvImp", "PDInvoice"))
            h.SetOption("FitekUsername", "")
            ' An empty user name must stop the export before anything is sent, which the empty
            ' sale folder confirms.
            Assert.Contains("Username is not defined", h.Run("FitekInvExp", "SDInvoice", "1"))
            Assert.Empty(h.Held("fitek", "sale"))
        End Using
    End Sub

    <Fact>
    Public Sub ASendTheServiceRefusesIsFiledAsAnError()
        Using h As New Harness()
            Dim messages = h.Run("FitekInvExp", "SDInvoice", "3")
            ' Seeded invoice 3 lacks a buyer registry code, and the service's refusal text is
            ' passed through to the messages.
            Assert.Contains("Buyer registry code missing on invoice 3", messages)
            Assert.Single(h.Files("Fitek", "ExpErrors"))
            ' The refused invoice keeps its unset send timestamp.
            Assert.Equal("1899-12-30T00:00:00", h.Sql("select einvoicesentts from sdinvoice where id=3")(0)("einvoicesentts"))
        End Using
    End Sub

End Class
