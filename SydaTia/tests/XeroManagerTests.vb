Imports System.ComponentModel
Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' The library's jobs against the Xero stand-in, started for each test with this folder's
''' TestOrganisation.xml.
''' </summary>
Public Class XeroManagerTests
    Implements IDisposable

    ''' <summary>
    ''' IDs of records in TestOrganisation.xml: the Zeta Homes contact, the contact with the bill
    ''' BILL-1, and invoice INV-0001.
    ''' </summary>
    Private Const Zeta As String = "00000000-0000-0000-0000-0000000000c1"
    Private Const Beta As String = "00000000-0000-0000-0000-0000000000c3"
    Private Const Invoice1 As String = "00000000-0000-0000-0000-000000000101"
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random temp folder and
    ''' token file, removed again in Dispose.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly tokenFile As String = Path.Combine(folder, "Token.txt")
    Private xero As XeroStandIn
    Private mgr As XeroManager
    ''' <summary>
    ''' Every Logging made by Connect is kept so Dispose can dispose all of them, including those
    ''' from tests that reconnect.
    ''' </summary>
    Private ReadOnly logs As New List(Of Logging)

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' Access tokens last 1800 seconds here; only the expiry test restarts with 1.
        StartXero(1800)
    End Sub

    Private Sub StartXero(tokenSeconds As Integer)
        ' Listening on port 0 lets the system pick a free port; the listener is stopped at once so
        ' XeroStandIn can bind that port.
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        xero = New XeroStandIn(port, "TestOrganisation.xml", tokenFile, tokenSeconds)
        ' APIURL and TokenURL are Shared, so tests that change them must not overlap; the assembly
        ' runs tests one at a time.
        XeroURLBuilder.APIURL = "http://127.0.0.1:" & port & "/api.xro/2.0/"
        XeroURLBuilder.TokenURL = "http://127.0.0.1:" & port & "/connect/token"
        mgr = Connect()
    End Sub

    Private Function Connect() As XeroManager
        logs.Add(New Logging)
        Dim m As New XeroManager(logs.Last) With {.ClientId = "app", .ClientSecret = "secret"}
        ' A failed connection fails the test with LastError as its message.
        Assert.True(m.PerformOAuth2(tokenFile), m.LastError)
        Return m
    End Function

    ''' <summary>
    ''' The server is disposed before the logs, and the folder with the token file is deleted last.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        xero.Dispose()
        logs.ForEach(Sub(log) log.Dispose())
        Directory.Delete(folder, True)
    End Sub

    Private Function Due(invoiceID As String) As String
        ' AmountDue is read fresh from the server on each call, so it shows payments and
        ' allocations just made.
        Return mgr.GetInvoice(invoiceID).AmountDue
    End Function

    <Fact>
    Public Sub ConnectsAndReadsTheOrganisation()
        Assert.Equal("Test Org", mgr.OrgName)
    End Sub

    <Fact>
    Public Sub ConnectsAgainAfterTheAccessTokenExpired()
        xero.Dispose()
        ' Restarting with 1-second tokens and sleeping 1.5 seconds leaves an expired access token
        ' in the file, so Connect must renew it.
        StartXero(1)
        Dim tokens As String = File.ReadAllText(tokenFile)
        Threading.Thread.Sleep(1500)
        Assert.Equal("Test Org", Connect().OrgName)
        ' The file holds access;refresh;tenant, so index 1, the refresh token, must change while
        ' index 2, the tenant, stays.
        Dim renewed = File.ReadAllText(tokenFile).Split(";"c)
        Assert.NotEqual(tokens.Split(";"c)(1), renewed(1))
        Assert.Equal(tokens.Split(";"c)(2), renewed(2))
    End Sub

    <Fact>
    Public Sub RefreshOAuth2RotatesAndRefusesAnOldToken()
        Dim tokens = File.ReadAllText(tokenFile).Split(";"c)
        Dim fresh = mgr.RefreshOAuth2(tokens(1), tokens(2))
        Assert.NotEqual(tokens(1), fresh.RefreshToken)
        Assert.Equal(tokens(2), fresh.TenantId)
        ' A refresh token works once: reusing the old one returns Nothing and puts the
        ' invalid_grant reply in LastError.
        Assert.Null(mgr.RefreshOAuth2(tokens(1), tokens(2)))
        Assert.Contains("invalid_grant", mgr.LastError)
    End Sub

    <Fact>
    Public Sub ContactsAreListedFilteredAndOrdered()
        ' A Contains search on "HOMES" finds "Alpha Homes" and "Zeta Homes", so the match ignores
        ' case, and the result comes back ordered by Name.
        Dim homes = mgr.GetContactsList(XeroURLBuilder.MethodName.Contains, "HOMES", "Name", "Name")
        Assert.Equal({"Alpha Homes", "Zeta Homes"}, homes.Select(Function(c) c.Name))
        Assert.Equal({"POBOX", "STREET"}, homes(0).Addresses.Select(Function(a) a.AddressType.ToString))
        ' Phones(3) is the fourth phone of Alpha Homes, its mobile.
        Assert.Equal(XeroContactPhone.XeroPhoneType.MOBILE, homes(0).Phones(3).PhoneType)
        ' With MethodName.None the lower-case "beta trading" still finds Beta Trading.
        Assert.Equal("Beta Trading", mgr.GetContactsList(XeroURLBuilder.MethodName.None, "beta trading", "Name").Single().Name)
        Assert.Equal("Zeta Homes", mgr.GetContact(Zeta).Name)
        Assert.Equal("Zeta Homes", mgr.GetContactsList(XeroURLBuilder.MethodName.None, Zeta, "ID").Single().Name)
    End Sub

    <Fact>
    Public Sub ContactsAreCreatedInBatchesAndUpdated()
        Dim added As New XeroContact With {.Name = "Gamma Ltd", .EmailAddress = "g@example.com"}
        Assert.True(mgr.CreateContact(added))
        ' CreateContact writes the new ContactID back into the object passed in.
        Assert.NotEmpty(added.ContactID)
        Dim batch As New XeroContactList From {New XeroContact With {.Name = "Delta"}, New XeroContact With {.Name = "Epsilon"}}
        Dim failed As XeroContactList = Nothing
        Assert.Equal(2, mgr.CreateContacts(batch, failed).Count)
        ' failed stays Nothing when every contact of the batch is created.
        Assert.Null(failed)
        added.EmailAddress = "new@example.com"
        Assert.True(mgr.UpdateContact(added))
        Assert.Equal("new@example.com", mgr.GetContact(added.ContactID).EmailAddress)
        ' Six contacts: the three in the file plus Gamma, Delta and Epsilon.
        Assert.Equal(6, mgr.GetContactsList().Count)
    End Sub

    <Fact>
    Public Sub AValidationErrorIsTheLastError()
        Assert.False(mgr.CreateContact(New XeroContact With {.EmailAddress = "nobody@example.com"}))
        Assert.Equal("The contact name must be specified", mgr.LastError)
        Dim failed As XeroContactList = Nothing
        ' One contact without a name makes CreateContacts return Nothing, and failed holds only
        ' that contact.
        Assert.Null(mgr.CreateContacts(New XeroContactList From {New XeroContact With {.Name = "Ok"}, New XeroContact With {.EmailAddress = "x@example.com"}}, failed))
        Assert.Equal("x@example.com", failed.Single().EmailAddress)
    End Sub

    <Fact>
    Public Sub InvoicesAreListedSubmittedPrintedAndEmailed()
        ' An empty contact ID lists every invoice of the type; a contact ID narrows it, and Zeta
        ' has no bills.
        Assert.Equal({"INV-0001"}, mgr.GetInvoiceList(XeroInvoiceType.ACCREC, "").Select(Function(i) i.InvoiceNumber))
        Assert.Equal({"BILL-1"}, mgr.GetInvoiceList(XeroInvoiceType.ACCPAY, Beta).Select(Function(i) i.InvoiceNumber))
        Assert.Empty(mgr.GetInvoiceList(XeroInvoiceType.ACCPAY, Zeta))
        Dim invoice As New XeroInvoice(XeroInvoiceType.ACCREC, mgr.GetContact(Zeta))
        invoice.LineItems.Add(New XeroInvoiceLine With {.Description = "Bench", .Quantity = "2", .UnitAmount = "50.00", .TaxType = "OUTPUT2"})
        Assert.True(mgr.SubmitInvoice(invoice))
        ' 2 × 50.00 = 100.00 plus OUTPUT2 at 15% (its rate in ReferenceDataIsRead) gives 115.00,
        ' the Total filled in after submitting.
        Assert.Equal("115.00", invoice.Total)
        Assert.Equal("Zeta Homes", mgr.GetInvoice(invoice.InvoiceNumber).Contact.Name)
        Dim pdf = Path.Combine(folder, "invoice.pdf")
        Assert.True(mgr.GetInvoicePdf(invoice.InvoiceID, pdf))
        Assert.Contains(invoice.InvoiceNumber & "  Total 115.00", File.ReadAllText(pdf))
        Assert.True(mgr.EmailInvoice(invoice.InvoiceID))
        Assert.True(mgr.GetInvoice(invoice.InvoiceID).SentToContact)
    End Sub

    <Fact>
    Public Sub PaymentsAreAddedAndRead()
        Assert.True(mgr.AddPayment(New XeroPayment With {.InvoiceNumber = "INV-0001", .Code = "090", .Amount = "15.00", .Date = Date.Today, .Reference = "Smith & Sons"}))
        ' Paying 15.00 of INV-0001's 115.00 leaves 100.00 due.
        Assert.Equal("100.00", Due(Invoice1))
        ' PaymentID holds the ID of the payment just added, and GetPayments finds it by that field
        ' in the Payments list.
        Dim payment = mgr.GetPayments(mgr.PaymentID, "PaymentID", "Payments").Single()
        Assert.Equal("INV-0001", payment.InvoiceNumber)
        Assert.Equal("15.00", payment.Amount)
        Assert.Equal("Paid twice", mgr.GetPaymentDetails("00000000-0000-0000-0000-0000000000f1"))

        Dim deposit As New BankDeposit With {.ContactID = Zeta, .BankAccountCode = "090", .Description = "Deposit", .Amount = "60.00", .AccountCode = "200"}
        ' A RECEIVE-PREPAYMENT deposit returns the new prepayment's ID, which the Prepayments and
        ' BankTransactions lookups below both find.
        Dim prepaymentID = mgr.AddBankDeposit(deposit, "RECEIVE-PREPAYMENT")
        Assert.Equal("60.00", mgr.GetPayments(prepaymentID, "PrepaymentID", "Prepayments").Single().Amount)
        Assert.Equal(prepaymentID, mgr.GetPayments("RECEIVE-PREPAYMENT", "Type", "BankTransactions").Single().PrePaymentID)
        Assert.Equal(prepaymentID, DirectCast(mgr.GetBankTrans(), PaymentList).Single().PrePaymentID)
    End Sub

    <Fact>
    Public Sub PrepaymentIsAllocatedToAnInvoice()
        Dim prepaymentID = mgr.AddBankDeposit(New BankDeposit With {.ContactID = Zeta, .BankAccountCode = "090", .Description = "Deposit", .Amount = "60.00", .AccountCode = "200"}, "RECEIVE-PREPAYMENT")
        ' The 60.00 prepayment covers 40.00, so due falls from 115.00 to 75.00 and 20.00 remains;
        ' the next 30.00 is refused.
        Assert.Equal("Loaded", mgr.AllocatePrePmnt(New AllocatePmnt With {.InvoiceID = Invoice1, .Amount = "40.00"}, prepaymentID))
        Assert.Equal("75.00", Due(Invoice1))
        Assert.NotEqual("Loaded", mgr.AllocatePrePmnt(New AllocatePmnt With {.InvoiceID = Invoice1, .Amount = "30.00"}, prepaymentID))
        Assert.Equal("The amount allocated is more than the credit remaining", mgr.LastError)
        Assert.Equal("NA", mgr.AddBankDeposit(New BankDeposit With {.ContactID = Zeta, .BankAccountCode = "090", .Amount = "5.00", .AccountCode = "200"}))
        Assert.Equal("", mgr.AddBankDeposit(New BankDeposit With {.ContactID = "00000000-0000-0000-0000-000000000000", .BankAccountCode = "090", .Amount = "5.00", .AccountCode = "200"}))
    End Sub

    <Fact>
    Public Sub CreditNoteIsAddedAndAllocated()
        Dim note As New CreateCreditNote With {.ContactID = Zeta, .Reference = "Refund", .InvoiceID = Invoice1, .Amount = "23.00"}
        ' One line of 1 × 20.00 with OUTPUT2 at 15% makes a 23.00 credit note; CreditID then holds
        ' its ID.
        Assert.True(mgr.AddCreditNote(note, {{"Refund", "1", "20.00", "200", "OUTPUT2"}}, 1))
        Assert.True(mgr.AllocateCredit(note, mgr.CreditID))
        ' Allocating the full 23.00 takes INV-0001 from 115.00 to 92.00 due, so 200.00 is more
        ' than is due.
        Assert.Equal("92.00", Due(Invoice1))
        note.Amount = "200.00"
        Assert.False(mgr.AllocateCredit(note, mgr.CreditID))
        Assert.Equal("The amount allocated is more than the amount due on the invoice", mgr.LastError)
    End Sub

    <Fact>
    Public Sub ManualJournalIsPosted()
        Dim journal As New ManualJournal With {.Narration = "Move"}
        ' The lines add up to zero: 10 debited to 200 and 10 credited to 090.
        journal.JournalLines.Add(New ManualJournal.JournalLine With {.LineAmount = "10", .AccountCode = "200"})
        journal.JournalLines.Add(New ManualJournal.JournalLine With {.LineAmount = "-10", .AccountCode = "090"})
        Assert.True(mgr.AddManualJournal(journal))
    End Sub

    <Fact>
    Public Sub QuotesAreListedByContactFilteredSortedSubmittedAndPrinted()
        Dim quotes = mgr.GetQuoteList(Zeta)
        ' CountAll counts every quote of the contact, whatever StatusFilter hides.
        Assert.Equal(3, quotes.CountAll)
        quotes.StatusFilter = XeroQuoteStatusCode.Sent
        ' Only the Sent quotes remain after the filter, and sorting by Total ascending puts
        ' QU-0002 before QU-0001.
        quotes.ApplySort(TypeDescriptor.GetProperties(GetType(XeroQuote))("Total"), ListSortDirection.Ascending)
        Assert.Equal({"QU-0002", "QU-0001"}, quotes.Select(Function(q) q.QuoteNumber))
        Assert.Equal("300.00", mgr.GetQuote("00000000-0000-0000-0000-000000000201").Total)
        Assert.Equal("Accepted", QuoteList.StatusFriendlyName(XeroQuoteStatusCode.Accepted))

        Dim quote As New XeroQuote(mgr.GetContact(Zeta)) With {.Reference = "job.msr"}
        quote.LineItems.Add(New XeroQuoteLine With {.Description = "Bench", .Quantity = "3", .UnitAmount = "10.00"})
        Assert.True(mgr.SubmitQuote(quote))
        ' The new quote is numbered QU-0005 and its SubTotal is 3 × 10.00 = 30.00.
        Assert.Equal("QU-0005", quote.QuoteNumber)
        Assert.Equal("30.00", quote.SubTotal)
        Dim pdf = Path.Combine(folder, "quote.pdf")
        Assert.True(mgr.GetQuotePdf(quote.QuoteID, pdf))
        Assert.StartsWith("%PDF", File.ReadAllText(pdf))
    End Sub

    <Fact>
    Public Sub PurchaseOrdersAreListedSubmittedAndPrinted()
        Assert.Equal("PO-0001", mgr.GetPurchaseOrderList().Single().PurchaseOrderNumber)
        Assert.Equal("80.00", mgr.GetPurchaseOrder("00000000-0000-0000-0000-000000000301").Total)
        Dim order As New XeroPurchaseOrder(mgr.GetContact(Beta))
        ' 70.00 less the 10% DiscountRate gives the 63.00 total checked in the PDF text.
        order.LineItems.Add(New XeroPurchaseOrderLine With {.Description = "Stone", .Quantity = "1", .UnitAmount = "70.00", .DiscountRate = "10"})
        Assert.True(mgr.SubmitPurchaseOrder(order))
        Assert.Equal("PO-0002", order.PurchaseOrderNumber)
        Dim pdf = Path.Combine(folder, "order.pdf")
        Assert.True(mgr.GetPurchaseOrderPdf(order.PurchaseOrderID, pdf))
        Assert.Contains("PO-0002  Total 63.00", File.ReadAllText(pdf))
        ' Each download gives its connection back, so more downloads in a row are still served.
        Assert.True(Threading.Tasks.Task.Run(Function() mgr.GetPurchaseOrderPdf(order.PurchaseOrderID, pdf) AndAlso mgr.GetPurchaseOrderPdf(order.PurchaseOrderID, pdf)).Wait(10000))
    End Sub

    <Fact>
    Public Sub ReferenceDataIsRead()
        Assert.Equal("W1", mgr.GetItems().Single().Code)
        Assert.Equal("North", mgr.GetTrackingCategories().Single().Options.Single().Name)
        Assert.Equal("Standard", mgr.GetBrandingThemes().Single().Name)
        Assert.Equal("New Zealand Dollar", mgr.GetCurrencies()("NZD"))
        Assert.Equal(2, mgr.GetAccounts().Count)
        ' Two accounts in all, of which only 090 is of type BANK.
        Assert.Equal("090", mgr.GetAccounts(XeroAccountType.BANK).Single().Code)
        ' EffectiveTaxRate comes back as the string "15.0000", not a number.
        Assert.Equal("15.0000", mgr.GetTaxRates()("OUTPUT2").EffectiveTaxRate)
    End Sub
End Class
