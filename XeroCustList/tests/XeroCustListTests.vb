Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Xml

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Form1 and Form2 as the program runs them, against the Xero stand-in with Customers.xml and
''' Main.directory in a temporary folder.
''' </summary>
Public Class XeroCustListTests
    Implements IDisposable

    Private ReadOnly xero As XeroStandIn
    ''' <summary>
    ''' The trailing separator is needed because Main.directory and Main.TokenPath are built by
    ''' appending file names directly.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        ' Binding to port 0 makes the OS choose a free port. The listener is stopped at once so
        ' that XeroStandIn can take that port.
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Main.directory = folder
        Main.TokenPath = folder & "Token.txt"
        Main.PvtConsumerKey = "app"
        Main.PvtConsumerSecret = "secret"
        ' XeroStandIn writes access;refresh;tenant into Main.TokenPath, which is the file
        ' PrivateAppAuth hands to PerformOAuth2. "Customers.xml" is resolved against the working
        ' directory.
        xero = New XeroStandIn(port, "Customers.xml", Main.TokenPath)
        ' These URLs are shared settings, and the forms' default instances are shared too, which
        ' is why parallel test runs are turned off for the assembly.
        SydaTia.XeroURLBuilder.APIURL = "http://127.0.0.1:" & port & "/api.xro/2.0/"
        SydaTia.XeroURLBuilder.TokenURL = "http://127.0.0.1:" & port & "/connect/token"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        xero.Dispose()
        ' Clearing the My.Forms default instances makes the next test create fresh Form2 and
        ' XeroQuoteResult forms, so one test's labels never carry into another.
        Global.XeroCustList.My.MyProject.Forms.XeroQuoteResult = Nothing
        Global.XeroCustList.My.MyProject.Forms.Form2 = Nothing
        IO.Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Each row becomes its cell texts joined with "|". A contact with empty columns still gives
    ''' eight fields, as in "Mid Traders|||||||".
    ''' </summary>
    Private Function Rows(form As Form1) As IEnumerable(Of String)
        Return form.ListView1.Items.Cast(Of ListViewItem).Select(
            Function(row) String.Join("|", row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(cell) cell.Text)))
    End Function

    Private Sub PressEnter(form As Form1)
        ' OnKeyDown is protected, so it is called through reflection on the Search box. This
        ' raises KeyDown for Enter without the box needing focus.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.Search, {New KeyEventArgs(Keys.Enter)})
    End Sub

    Private Function Selected(form As Form1) As String
        ' Last() throws when nothing is selected, so a search that finds no match fails the test
        ' here.
        Return form.ListView1.SelectedItems.Cast(Of ListViewItem).Last().Text
    End Function

    <Fact>
    Public Sub Form1ListsTheCustomersInNameOrder()
        Using form As New Form1
            form.Show()
            Assert.Equal("Connected to Test Org", form.ToolStripStatusLabel1.Text)
            ' The expected rows are in name order and keep the raw & and < characters, so the list
            ' shows unescaped text.
            Assert.Equal({"A & B Homes|1 <Main> St|Te Aro|Wellington|6011|04 1|027 1|ab@example.com",
                          "Mid Traders|||||||",
                          "Zeta Homes|9 Zed Rd|Zedville|Auckland|1010|09 9|021 9|z@example.com"}, Rows(form))
        End Using
    End Sub

    <Fact>
    Public Sub SearchFindsTheFirstMatchThenTheNextAndStartsAgainOnANewTerm()
        Using form As New Form1
            form.Show()
            form.Search.Text = "homes"
            PressEnter(form)
            Assert.Equal("A & B Homes", Selected(form))
            PressEnter(form)
            Assert.Equal("Zeta Homes", Selected(form))
            ' Only the case changes, yet the search goes back to the first match. This shows that
            ' matching ignores case and that any edit to the text starts over.
            form.Search.Text = "HOMES"
            PressEnter(form)
            Assert.Equal("A & B Homes", Selected(form))
        End Using
    End Sub

    <Fact>
    Public Sub TheChosenCustomerIsWrittenAsEscapedXml()
        Using form As New Form1
            form.Show()
            form.ListView1.Items(0).Selected = True
            Dim customer As New XmlDocument
            ' LoadXml succeeds only if createXMLCust returns well-formed XML. The Contains check
            ' below confirms that & is written as &amp;.
            customer.LoadXml(form.createXMLCust())
            Dim node = customer.SelectSingleNode("Products/Customer")
            Assert.Equal({"A & B Homes", "1 <Main> St", "Te Aro", "Wellington", "6011", "04 1", "027 1", "ab@example.com"},
                         {"Name", "AddressLine1", "AddressLine2", "City", "PostalCode", "Phone", "Phone2", "Email"}.Select(Function(n) node(n).InnerText))
            Assert.Contains("<Name>A &amp; B Homes</Name>", form.createXMLCust())
        End Using
    End Sub

    Private Sub RunQuote(customer As String)
        ' The lines are chosen so the expected subtotal can be worked by hand: 2 × 150.00 + 1 ×
        ' 320.00 = 620.00.
        File.WriteAllText(folder & "MyXML.xml", "<Products><Customer><Name>" & customer & "</Name></Customer><FileName>job.msr</FileName>" &
            "<Product><Description>Bench</Description><Quantity>2</Quantity><UnitPrice>150.00</UnitPrice></Product>" &
            "<Product><Description>Cabinet</Description><Quantity>1</Quantity><UnitPrice>320.00</UnitPrice></Product></Products>")
        ' Form2 does all its work in Load and closes itself, so ShowDialog returns once the quote
        ' has been submitted or refused.
        Global.XeroCustList.My.MyProject.Forms.Form2.ShowDialog()
    End Sub

    <Fact>
    Public Sub QuoteIsLoadedToXeroForTheCustomer()
        RunQuote("Zeta Homes")
        Dim result = Global.XeroCustList.My.MyProject.Forms.XeroQuoteResult
        Assert.Equal({"QU-0001", "Zeta Homes", "job.msr", "Quote loaded to Xero"}, {result.qNum.Text, result.qCust.Text, result.qFile.Text, result.qResult.Text})
        ' The quote is read back from the server through Main.XeroMgr, so the asserts check what
        ' was stored. Single() fails if zero or several quotes come back.
        Dim quote = Main.XeroMgr.GetQuoteList("00000000-0000-0000-0000-0000000000c1").Single()
        Assert.Equal("job.msr", quote.Reference)
        Assert.Equal({"Bench 2 150.00", "Cabinet 1 320.00"}, quote.LineItems.Select(Function(l) l.Description & " " & l.Quantity & " " & l.UnitAmount))
        ' 620.00 is worked out by the server from the submitted lines. Form2 never sends a total.
        Assert.Equal("620.00", quote.SubTotal)
    End Sub

    <Fact>
    Public Sub QuoteForACustomerUnknownToXeroSaysSo()
        RunQuote("Nobody Ltd")
        Dim result = Global.XeroCustList.My.MyProject.Forms.XeroQuoteResult
        ' No quote is submitted, so qNum keeps the empty text of the freshly created
        ' XeroQuoteResult.
        Assert.Equal("", result.qNum.Text)
        Assert.Equal("Customer Nobody Ltd is not in Xero", result.qResult.Text)
    End Sub
End Class
