' Forms and the log file are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class XeroURLBuilderTests
    ''' <summary>
    ''' Returns the decoded text after the seven characters of "?where=", so the assertions compare
    ''' readable filter syntax instead of percent-escapes.
    ''' </summary>
    Private Function Where(url As String) As String
        Return Uri.UnescapeDataString(url.Substring(url.IndexOf("?where=") + 7))
    End Function

    <Fact>
    Public Sub FiltersAreJoinedByTheirOperators()
        Dim url As New XeroURLBuilder("Invoices")
        url.AddFilter("Type", "ACCPAY")
        ' The operator given with a filter joins it to the filter before it: OR here becomes "||"
        ' and the AND on Reference becomes "&&", while the first filter gets no operator.
        url.AddFilter("Status", "PAID", XeroURLBuilder.FilterOperator.OR)
        url.AddFilter("Reference", "Ab", XeroURLBuilder.MethodName.StartsWith, XeroURLBuilder.FilterOperator.AND, True)
        Assert.StartsWith(XeroURLBuilder.APIURL & "Invoices/?where=", url.ToString)
        Assert.Equal("Type==""ACCPAY"" || Status==""PAID"" && Reference.StartsWith(""Ab"")", Where(url.ToString))
    End Sub

    <Fact>
    Public Sub CaseInsensitiveToStringAndGuidForms()
        Dim url As New XeroURLBuilder("Contacts")
        ' All flags False lowers field and value (Name.ToLower()=="acme ltd"); True, False, True
        ' keeps case and adds ToString(); False, True, True gives the Guid("...") form; Contains
        ' with no flags lowers both sides.
        url.AddFilter("Name", "ACME Ltd", XeroURLBuilder.FilterOperator.AND, False, False, False)
        url.AddFilter("Type", "BANK", XeroURLBuilder.FilterOperator.AND, True, False, True)
        url.AddFilter("ContactID", "a1b2", XeroURLBuilder.FilterOperator.AND, False, True, True)
        url.AddFilter("Name", "ACME", XeroURLBuilder.MethodName.Contains)
        Assert.Equal("Name.ToLower()==""acme ltd"" && Type.ToString()==""BANK"" && ContactID=Guid(""a1b2"") && Name.ToLower().Contains(""acme"")", Where(url.ToString))
    End Sub

    <Fact>
    Public Sub OrderStartsOrJoinsTheQuery()
        ' With no filter the order opens the query as "?order="; once a filter exists it follows
        ' as "&order=".
        Dim url As New XeroURLBuilder("Items") With {.OrderBy = "Code"}
        Assert.Equal(XeroURLBuilder.APIURL & "Items/?order=Code", url.ToString)
        url.AddFilter("Code", "A")
        Assert.EndsWith("&order=Code", url.ToString)
    End Sub

    <Fact>
    Public Sub ItemPathReplacesFiltersAndStaysWithItsBuilder()
        Dim one As New XeroURLBuilder("Invoices", "INV-0001")
        ' The item path wins: the filter added here is left out of the URL.
        one.AddFilter("Type", "ACCREC")
        Assert.Equal(XeroURLBuilder.APIURL & "Invoices/INV-0001", one.ToString)
        Assert.Equal(XeroURLBuilder.APIURL & "Contacts/", New XeroURLBuilder("Contacts").ToString)
        Assert.Equal(XeroURLBuilder.APIURL & "Payments/", XeroURLBuilder.CreateString("Payments", ""))
    End Sub

    <Fact>
    Public Sub AllocationEndpointsCarryTheCreditID()
        ' xCredID is Shared, so it is reset at the end; while it holds C1, Allocations and
        ' Prepayments both gain the C1/Allocations/ part.
        XeroURLBuilder.xCredID = "C1"
        Assert.Equal(XeroURLBuilder.APIURL & "CreditNotes/C1/Allocations/", New XeroURLBuilder("Allocations").ToString)
        Assert.Equal(XeroURLBuilder.APIURL & "Prepayments/C1/Allocations/", New XeroURLBuilder("Prepayments").ToString)
        XeroURLBuilder.xCredID = ""
        Assert.Equal(XeroURLBuilder.APIURL & "Prepayments/", New XeroURLBuilder("Prepayments").ToString)
    End Sub
End Class

Public Class XmlIndexerTests
    ''' <summary>
    ''' Total occurs twice, 10 on the invoice and 4 on its line, and Name only inside Contact, so
    ''' depth changes which value each key finds.
    ''' </summary>
    Private Const Invoice As String = "<Invoice><InvoiceNumber>INV-1</InvoiceNumber><Contact><Name>Acme</Name></Contact><Total>10</Total><LineItems><LineItem><Total>4</Total></LineItem></LineItems></Invoice>"

    <Fact>
    Public Sub DepthZeroFlattensEveryLevelAndLaterNamesWin()
        Dim x As New XmlIndexer(Invoice)
        Assert.Equal("Acme", x("Name"))
        ' Both Totals are flattened into one key and the line's 4, read later, replaces the
        ' invoice's 10.
        Assert.Equal("4", x("Total"))
        Assert.Equal("none", x("Missing", "none"))
    End Sub

    <Fact>
    Public Sub DepthKeepsOnlyThatLevel()
        Dim x As New XmlIndexer(Invoice, 1)
        ' Depth 1 keeps only the invoice's own children, so Total is 10 and Contact's Name is
        ' absent.
        Assert.Equal("10", x("Total"))
        Assert.Equal("INV-1", x("InvoiceNumber"))
        Assert.False(x.ContainsKey("Name"))
    End Sub

    <Fact>
    Public Sub ToXmlWritesPairsEscapedAndSkipsEmptyValues()
        Dim x As New XmlIndexer()
        x("Name", Nothing) = "A & B"
        x("Empty", Nothing) = ""
        ' A set value that is empty falls back to the second argument (Code becomes DEF), and an
        ' empty result with no fallback, like Empty, is left out of ToXml.
        x("Code", "DEF") = ""
        Assert.Equal("<Name>A &amp; B</Name><Code>DEF</Code>", x.ToXml())
        Assert.Equal("<Contact><Name>A &amp; B</Name><Code>DEF</Code></Contact>", x.ToXml("Contact"))
    End Sub
End Class

Public Class LoggingTests
    <Fact>
    Public Sub AnEntryIsWrittenToTheLogFile()
        Using log As New Logging()
            log.LogComment("first entry", "LoggingTests")
            log.EndLog()
            Dim text As String = IO.File.ReadAllText(log.LogFilePath)
            Assert.Contains("Message: first entry", text)
            Assert.Contains("Source: LoggingTests", text)
        End Using
    End Sub

    <Fact>
    Public Sub LevelZeroWritesNoFile()
        Using log As New Logging() With {.LogLevel = 0}
            ' Deleting first makes the Exists check below prove that level 0 wrote nothing, rather
            ' than seeing a file left from an earlier test.
            IO.File.Delete(log.LogFilePath)
            log.LogComment("not written")
            log.LogException(New Exception("not written"), "LoggingTests", "", False)
            log.EndLog()
            Assert.False(IO.File.Exists(log.LogFilePath))
        End Using
    End Sub

    <Fact>
    Public Sub EndLogRemovesAnEmptyLog()
        Using log As New Logging()
            ' An entry that fails while it is built leaves the new file empty.
            log.LogException(Nothing, "LoggingTests", "", False)
            Assert.True(IO.File.Exists(log.LogFilePath))
            log.EndLog()
            Assert.False(IO.File.Exists(log.LogFilePath))
        End Using
    End Sub
End Class

Public Class StringEditTests
    <Fact>
    Public Sub ButtonsFormatRevertAndAccept()
        Using fm As New frmStringEdit("<a><b>1</b></a>")
            ' The form must be shown, since PerformClick does nothing on a button that cannot be
            ' selected.
            fm.Show()
            Dim box As TextBox = fm.Controls("TextBox1")
            CType(fm.Controls("btnFormatXml"), Button).PerformClick()
            ' The Replace calls turn any line ending into CRLF, so the two-space indent is checked
            ' however the formatter breaks lines.
            Assert.Contains("<a>" & vbCrLf & "  <b>1</b>" & vbCrLf & "</a>", box.Text.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
            box.Text = "not xml"
            CType(fm.Controls("btnFormatXml"), Button).PerformClick()
            Assert.Equal("not xml", fm.TheString)
            CType(fm.Controls("btnRevert"), Button).PerformClick()
            ' Revert goes back to the string the form was opened with, not the last text in the
            ' box.
            Assert.Equal("<a><b>1</b></a>", fm.TheString)
            box.Text = "edited"
            CType(fm.Controls("btnOk"), Button).PerformClick()
            Assert.False(fm.Visible)
            Assert.Equal("edited", fm.TheString)
        End Using
    End Sub
End Class
