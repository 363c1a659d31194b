''' <summary>
''' Checks both directions of the library's XML handling: XeroXmlReadTests parses literal XML
''' through Doc and compares the fields of contacts, organisations, lists and tax rates, while
''' XeroXmlWriteTests builds documents with ManualJournal, BankDeposit, AllocatePmnt,
''' CreateCreditNote and XeroPurchaseOrderLine and reads them back through Node. Doc and Node both
''' parse with XmlDocument.LoadXml, so text that is not well formed fails the test at once. Node
''' selects by XPath, so each write test checks the element path as well as the text of its values.
''' Dates are fixed to the class's Day so the yyyy-MM-dd text can be compared exactly.
''' </summary>
Public Class XeroXmlReadTests
    Private Function Doc(xml As String) As XmlDocument
        Dim d As New XmlDocument
        d.LoadXml(xml)
        Return d
    End Function

    <Fact>
    Public Sub ContactAndOrganisationReadPaymentTermsAndBrandingTheme()
        ' The contact is read from a whole Response document, including the nested PaymentTerms
        ' and BrandingTheme.
        Dim contact As New XeroContact(Doc("<Response><Contacts><Contact><ContactID>c1</ContactID><Name>Acme</Name>" &
            "<PaymentTerms><Bills><Day>20</Day><Type>OFFOLLOWINGMONTH</Type></Bills><Sales><Day>7</Day><Type>DAYSAFTERBILLDATE</Type></Sales></PaymentTerms>" &
            "<BrandingTheme><BrandingThemeID>b1</BrandingThemeID><Name>Standard</Name><SortOrder>0</SortOrder><CreatedDateUTC>2020-01-01T00:00:00</CreatedDateUTC></BrandingTheme>" &
            "</Contact></Contacts></Response>"))
        Assert.Equal("20", contact.PaymentTerms.Bills.Day)
        Assert.Equal("OFFOLLOWINGMONTH", contact.PaymentTerms.Bills.Type)
        Assert.Equal("7", contact.PaymentTerms.Sales.Day)
        Assert.Equal("DAYSAFTERBILLDATE", contact.PaymentTerms.Sales.Type)
        Assert.Equal("b1", contact.BrandingTheme.BrandingThemeID)
        Assert.Equal("Standard", contact.BrandingTheme.Name)
        Assert.Equal("0", contact.BrandingTheme.SortOrder)
        Assert.Equal("2020-01-01T00:00:00", contact.BrandingTheme.CreatedDateUTC)

        ' The organisation has only Sales terms, so Bills is the case without its element.
        Dim org As New XeroOrganisation(Doc("<Response><Organisations><Organisation><Name>Org</Name>" &
            "<PaymentTerms><Sales><Day>14</Day><Type>DAYSAFTERBILLDATE</Type></Sales></PaymentTerms></Organisation></Organisations></Response>"))
        Assert.Equal("14", org.PaymentTerms.Sales.Day)
        Assert.Equal("", org.PaymentTerms.Bills.Day)
    End Sub

    <Fact>
    Public Sub ListsReadTheirResponses()
        Dim themes As New BrandingThemeList(Doc("<Response><BrandingThemes><BrandingTheme><BrandingThemeID>b1</BrandingThemeID><Name>Standard</Name></BrandingTheme>" &
            "<BrandingTheme><BrandingThemeID>b2</BrandingThemeID><Name>Special</Name></BrandingTheme></BrandingThemes></Response>"))
        ' Themes keep the order of the document.
        Assert.Equal({"Standard", "Special"}, themes.Select(Function(t) t.Name))

        Dim items As New ItemList
        items.LoadXml(Doc("<Response><Items><Item><ItemID>i1</ItemID><Code>W1</Code><Name>Widget</Name><SalesDetails><UnitPrice>9.50</UnitPrice></SalesDetails></Item></Items></Response>"))
        ' LoadXml appends to the new, empty list, so the one item is at index 0; SalesUnitPrice
        ' comes from SalesDetails/UnitPrice.
        Assert.Equal("W1", items(0).Code)
        Assert.Equal("9.50", items(0).SalesUnitPrice)

        Dim currencies As New XeroCurrencies(Doc("<Response><Currencies><Currency><Code>NZD</Code><Description>New Zealand Dollar</Description></Currency>" &
            "<Currency><Code>AUD</Code><Description>Australian Dollar</Description></Currency></Currencies></Response>"))
        ' The test expects the keys in the order the currencies appear.
        Assert.Equal({"NZD", "AUD"}, currencies.Keys)
        Assert.Equal("Australian Dollar", currencies("AUD"))
    End Sub

    <Fact>
    Public Sub TaxComponentRateIsADecimal()
        ' XeroTaxRate takes the TaxRate element itself, not a Response document.
        Dim rate As New XeroTaxRate(Doc("<TaxRate><TaxType>OUTPUT2</TaxType><TaxComponents><TaxComponent><Name>GST</Name><Rate>15.0000</Rate><IsCompound>false</IsCompound></TaxComponent></TaxComponents></TaxRate>").DocumentElement)
        ' GetRate turns the text "15.0000" into the Decimal 15.
        Assert.Equal(15D, rate.TaxComponents(0).GetRate())
    End Sub
End Class

Public Class XeroXmlWriteTests
    ''' <summary>
    ''' A fixed Day lets the written Date be compared with a literal.
    ''' </summary>
    Private ReadOnly Day As New Date(2026, 3, 5)

    Private Function Node(xml As String, path As String) As XmlNode
        Dim d As New XmlDocument
        d.LoadXml(xml)
        ' SelectSingleNode gives Nothing when the path is absent, so a wrong root fails at the
        ' next member access.
        Return d.SelectSingleNode(path)
    End Function

    <Fact>
    Public Sub ManualJournalWritesItsLines()
        Dim journal As New ManualJournal With {.Narration = "Move", .Date = Day}
        journal.JournalLines.Add(New ManualJournal.JournalLine With {.LineAmount = "10", .AccountCode = "200", .Description = "in"})
        journal.JournalLines.Add(New ManualJournal.JournalLine With {.LineAmount = "-10", .AccountCode = "400", .TaxType = "NONE"})
        Dim mj = Node(journal.CreateXml(), "/ManualJournals/ManualJournal")
        Assert.Equal("Move", mj("Narration").InnerText)
        Assert.Equal("2026-03-05", mj("Date").InnerText)
        ' LineAmountTypes was not set, so its default NoTax is written.
        Assert.Equal("NoTax", mj("LineAmountTypes").InnerText)
        Dim lines = mj.SelectNodes("JournalLines/JournalLine")
        Assert.Equal(2, lines.Count)
        Assert.Equal("200", lines(0)("AccountCode").InnerText)
        Assert.Equal("-10", lines(1)("LineAmount").InnerText)
        Assert.Equal("NONE", lines(1)("TaxType").InnerText)
    End Sub

    <Fact>
    Public Sub BankDepositIsOneLineOfItsType()
        Dim deposit As New BankDeposit With {.ContactID = "c1", .BankAccountCode = "090", .Date = Day, .Reference = "R1",
            .Description = "Deposit", .Amount = "250.00", .AccountCode = "200"}
        Dim bt = Node(deposit.CreateXml("RECEIVE-PREPAYMENT"), "/BankTransactions/BankTransaction")
        Assert.Equal("RECEIVE-PREPAYMENT", bt("Type").InnerText)
        Assert.Equal("c1", bt.SelectSingleNode("Contact/ContactID").InnerText)
        Assert.Equal("090", bt.SelectSingleNode("BankAccount/Code").InnerText)
        Assert.Equal("R1", bt("Reference").InnerText)
        Dim line = bt.SelectSingleNode("LineItems/LineItem")
        ' Quantity is always 1 and UnitAmount carries Amount, so the line's value is the deposit
        ' itself.
        Assert.Equal("1", line("Quantity").InnerText)
        Assert.Equal("250.00", line("UnitAmount").InnerText)
        Assert.Equal("200", line("AccountCode").InnerText)
    End Sub

    <Fact>
    Public Sub AllocationsStartWithTheirRootSoTheyArePut()
        Dim prepayment As String = New AllocatePmnt With {.InvoiceID = "i1", .Amount = "40", .Date = Day}.PrePayment()
        Assert.StartsWith("<Allocations>", prepayment)
        Dim a = Node(prepayment, "/Allocations/Allocation")
        Assert.Equal("i1", a.SelectSingleNode("Invoice/InvoiceID").InnerText)
        Assert.Equal("40", a("Amount").InnerText)
        Assert.Equal("2026-03-05", a("Date").InnerText)

        Dim credit As New CreateCreditNote With {.InvoiceID = "i2", .Amount = "15", .Date = Day}
        ' The credit note's allocation is built by AllocatePmnt from its own InvoiceID, Amount and
        ' Date, so it has the same form.
        Assert.StartsWith("<Allocations>", credit.CreateAllocation())
        Assert.Equal("i2", Node(credit.CreateAllocation(), "//Invoice/InvoiceID").InnerText)
    End Sub

    <Fact>
    Public Sub PurchaseOrderLineKeepsItsID()
        Dim line As New XeroPurchaseOrderLine(Node("<LineItem><Description>Stone</Description><LineItemID>l1</LineItemID></LineItem>", "LineItem"))
        ' The LineItemID read from the element is written back by ToXml.
        Assert.Equal("l1", Node(line.ToXml(), "LineItem/LineItemID").InnerText)
    End Sub

    <Fact>
    Public Sub CreditNoteTakesTheFirstRowsOfItsLines()
        Dim lines(,) As String = {{"Refund", "2", "5.00", "200", "OUTPUT2"}, {"Extra", "1", "1.00", "200", ""}, {"unused", "", "", "", ""}}
        Dim note As New CreateCreditNote With {.ContactID = "c1", .Date = Day, .Reference = "CR"}
        ' With lCount 2 only the first two rows are written; the third row is never read.
        Dim cn = Node(note.CreateXml("ACCRECCREDIT", lines, 2), "/CreditNotes/CreditNote")
        Assert.Equal("ACCRECCREDIT", cn("Type").InnerText)
        Assert.Equal("c1", cn.SelectSingleNode("Contact/ContactID").InnerText)
        Dim items = cn.SelectNodes("LineItems/LineItem")
        Assert.Equal(2, items.Count)
        ' Columns 0 to 4 of a row map to Description, Quantity, UnitAmount, AccountCode and
        ' TaxType.
        Assert.Equal({"Refund", "2", "5.00", "200", "OUTPUT2"}, {"Description", "Quantity", "UnitAmount", "AccountCode", "TaxType"}.Select(Function(n) items(0)(n).InnerText))
        Assert.Equal("Extra", items(1)("Description").InnerText)
    End Sub
End Class
