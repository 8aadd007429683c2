''' <summary>The E-arveldaja send job against the stand-in server, and the rules it rests on.</summary>
Public Class EArveldajaTests

    <Fact>
    Public Sub EArveldajaInvExpForwardsEachInvoice()
        Using h As New Harness()
            Assert.Contains("Data successfully sent", h.Run("EArveldajaInvExp", "SDInvoice", "1,2"))
            Dim held = h.Held("earveldaja", "")
            Assert.Contains("SAF_10000001_A-1001_1.xml", held)
            Assert.Contains("SAF_10000001_A-1002_2.pdf", held)
            ' The .txt file holds one name=value line per request attribute, so this checks the
            ' channel chosen for invoice 1.
            Assert.Contains("channel=Omniva", File.ReadAllText(Path.Combine(h.ServerData, "earveldaja", "SAF_10000001_A-1001_1.txt")))
            ' The server's reply status and message are stored on the invoice row as "status:
            ' message"; here that is "OK" joined to the server's forwarding text.
            Assert.Equal("OK: Invoice SAF_10000001_A-1001_1 forwarded to Omniva", h.Sql("select einvoicesendstatus from sdinvoice where id=1")(0)("einvoicesendstatus"))
            ' One success log row per sent invoice, so two ids give two rows.
            Assert.Equal(2, h.Sql("select * from saflog where description like 'E-arveldaja: Invoices successfully sent%'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub EachInvoiceGoesWithItsOwnPdfOnly()
        Using h As New Harness()
            ' Invoice 2 is moved to a company added here, a grcompreport row is added and
            ' DefaultReportID is 0. The assertions then expect a PDF for invoice 1 and none for
            ' invoice 2, so one invoice's PDF must never be sent along with another.
            h.Sql("insert into grcompany values (6, 'OTHER', 'Other AS', '10000006', '', 'pEAB')")
            h.Sql("update sdinvoice set idgrcompany=6 where id=2")
            h.Sql("insert into grcompreport values (2, 'SDInvoice', 1)")
            Assert.Contains("Data successfully sent", h.Run("EArveldajaInvExp", "SDInvoice", "1,2", "DefaultReportID=0"))
            Dim held = h.Held("earveldaja", "")
            Assert.Contains("SAF_10000001_A-1001_1.pdf", held)
            Assert.Contains("SAF_10000001_A-1002_2.xml", held)
            Assert.DoesNotContain("SAF_10000001_A-1002_2.pdf", held)
        End Using
    End Sub

    <Fact>
    Public Sub ACallersXmlIsSentForTheCurrentInvoice()
        Using h As New Harness()
            ' A caller's XMLString replaces the generated XML, but the held file is still named
            ' after invoice 1, because the server takes the name from the request's invoiceId
            ' attribute and not from the XML, whose invoiceId here is "caller".
            Assert.Contains("Data successfully sent", h.Run("EArveldajaInvExp", "SDInvoice", "XMLString=<E_Invoice><Header/><Invoice invoiceId=""caller""/></E_Invoice>"))
            Assert.Contains("caller", File.ReadAllText(Path.Combine(h.ServerData, "earveldaja", "SAF_10000001_A-1001_1.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub NoContractOrAnotherOwnerStopsTheSend()
        Using h As New Harness()
            ' The contract option is three #-separated fields. A last field of 0 gives the
            ' no-contract message, and a first field other than 10000001 gives the regno mismatch.
            h.SetOption("EArveldajaContract", "10000001#2026-01-01#0")
            Assert.Contains("No contract with E-arveldaja created", h.Run("EArveldajaInvExp", "SDInvoice", "1"))
            h.SetOption("EArveldajaContract", "99999999#2026-01-01#1")
            Assert.Contains("Contract regno didnt match", h.Run("EArveldajaInvExp", "SDInvoice", "1"))
            ' Neither refusal reaches the server, so its folder stays empty.
            Assert.Empty(h.Held("earveldaja", ""))
        End Using
    End Sub

    <Fact>
    Public Sub PartnersWithoutRegnoOrChannelAndNotesWithoutInvoiceAreRefused()
        Using h As New Harness()
            ' Invoices 3 and 4 are refused for different partners, and each message names the
            ' partner and its own reason; the bad channel is quoted as it was set.
            Dim messages = h.Run("EArveldajaInvExp", "SDInvoice", "3,4")
            Assert.Contains("Partner Without Regno OU: regno is missing", messages)
            Assert.Contains("Unknown Channel OU: wrong ChannelID - 'xEAb'", messages)
            ' Record 12 of SDConsignmD is refused because it has no invoice, and it is refused
            ' before anything is sent.
            Assert.Contains("Buyer AS: invoice is missing", h.Run("EArveldajaInvExp", "SDConsignmD", "12"))
            Assert.Empty(h.Held("earveldaja", ""))
            ' The three refused records, two invoices and one note, give three failure log rows,
            ' and nothing is held by the server.
            Assert.Equal(3, h.Sql("select * from saflog where description like 'E-arveldaja: Sending invoices failed%'").Count)
        End Using
    End Sub

End Class
