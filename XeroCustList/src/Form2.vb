Imports System.Xml

Public Class Form2

    ''' <summary>
    ''' Connects Main.XeroMgr to Xero with the app's key and secret and the tokens in
    ''' Main.TokenPath, and writes the outcome into status.
    ''' </summary>
    Public Function PrivateAppAuth(key As String, secret As String, status As ToolStripStatusLabel, showError As Boolean) As Boolean
        ' Each call builds a new XeroManager into Main.XeroMgr, so Form2_Load can read LastError
        ' from it even when the connection fails.
        Main.XeroMgr = New SydaTia.XeroManager(New SydaTia.Logging)
        Main.XeroMgr.ClientId = key
        Main.XeroMgr.ClientSecret = secret
        If Main.XeroMgr.PerformOAuth2(Main.TokenPath) Then
            status.Text = "Connected to " & Main.XeroMgr.OrgName
            Return True
        End If
        status.Text = Main.XeroMgr.LastError
        If showError Then MsgBox(Main.XeroMgr.LastError, MsgBoxStyle.Critical, "Xero")
        Return False
    End Function

    ''' <summary>
    ''' The quote mode: loads the host's quote in MyXML.xml into Xero as a quote for its customer,
    ''' and fills XeroQuoteResult with the outcome.
    ''' </summary>
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' showError is True here, so a failed connection shows a critical message box before the
        ' result form is filled in.
        Dim connected As Boolean = PrivateAppAuth(PvtConsumerKey, PvtConsumerSecret, ToolStripStatusLabel1, True)

        Dim products As New XmlDocument
        ' The file name is appended straight to directory, so directory has to end with a path
        ' separator.
        products.Load(directory & "MyXML.xml")
        ' SelectSingleNode gives Nothing for a missing path, so a MyXML.xml without
        ' Products/Customer/Name or Products/FileName throws here.
        Dim customerName As String = products.SelectSingleNode("Products/Customer/Name").InnerText
        Dim fileName As String = products.SelectSingleNode("Products/FileName").InnerText
        XeroQuoteResult.qCust.Text = customerName
        XeroQuoteResult.qFile.Text = fileName

        If Not connected Then
            XeroQuoteResult.qResult.Text = Main.XeroMgr.LastError
        Else
            ' The lookup is made with the customer name and "Name". When several contacts come
            ' back, only the first one gets the quote.
            Dim contacts As SydaTia.XeroContactList = Main.XeroMgr.GetContactsList(SydaTia.XeroURLBuilder.MethodName.None, customerName, "Name")
            If contacts.Count = 0 Then
                XeroQuoteResult.qResult.Text = "Customer " & customerName & " is not in Xero"
            Else
                Dim quote As New SydaTia.XeroQuote(contacts(0))
                quote.Reference = fileName
                For Each product As XmlNode In products.SelectNodes("Products/Product")
                    ' Description, Quantity and UnitAmount are taken straight from each Product's
                    ' InnerText and are not parsed here. The test's Bench line gives "2" and
                    ' "150.00".
                    quote.LineItems.Add(New SydaTia.XeroQuoteLine With {
                        .Description = product("Description").InnerText,
                        .Quantity = product("Quantity").InnerText,
                        .UnitAmount = product("UnitPrice").InnerText})
                Next
                If Main.XeroMgr.SubmitQuote(quote) Then
                    ' QuoteNumber is read only after SubmitQuote succeeds, which is when it holds
                    ' the number Xero assigned (QU-0001 in the tests).
                    XeroQuoteResult.qNum.Text = quote.QuoteNumber
                    XeroQuoteResult.qResult.Text = "Quote loaded to Xero"
                Else
                    XeroQuoteResult.qResult.Text = Main.XeroMgr.LastError
                End If
            End If
        End If
        ' The form closes itself at the end of Load on every path. ShowDialog then returns at
        ' once, and the outcome stays only in XeroQuoteResult's labels.
        Me.Close()
    End Sub
End Class
