' Stand-in for Xero's API (api.xero.com) and its token service (identity.xero.com), which can't be
' reached here. It serves both on 127.0.0.1 for one organisation loaded from an XML data file in
' Xero's Response form, and keeps everything in memory: lists and records are read back with
' Xero's where/order filters, posted records are stored with their IDs, numbers and totals,
' payments and allocations change what invoices owe, and a PDF is a one-page stand-in for Xero's
' renderer. Tokens rotate on every refresh and expire after a set number of seconds.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class XeroStandIn
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    Private ReadOnly data As New XmlDocument
    Private ReadOnly tokenLife As TimeSpan
    Private ReadOnly tenantId As String = Guid.NewGuid.ToString
    Private accessToken, refreshToken As String
    Private issued As DateTime
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly Prefixes As New Dictionary(Of String, String) From {
        {"Invoices", "INV"}, {"Quotes", "QU"}, {"PurchaseOrders", "PO"}, {"CreditNotes", "CN"}}
    Private Shared ReadOnly Clause As New Regex("^(?<path>\w+(?:\.\w+)*?)(?<lower>\.ToLower\(\))?(?:\.ToString\(\))?" &
        "(?:==""(?<equals>.*)""|=Guid\(""(?<guid>.*)""\)|\.(?<method>Contains|StartsWith|EndsWith)\(""(?<value>.*)""\))$")

    ''' <summary>
    ''' Loads the organisation, writes access;refresh;tenant to tokenFile and starts answering on
    ''' http://127.0.0.1:port/.
    ''' </summary>
    Public Sub New(port As Integer, dataFile As String, tokenFile As String, Optional tokenSeconds As Integer = 1800)
        data.Load(dataFile)
        For Each contact In Records("Contacts")
            NormaliseContact(contact)
        Next
        tokenLife = TimeSpan.FromSeconds(tokenSeconds)
        NewTokens()
        File.WriteAllText(tokenFile, accessToken & ";" & refreshToken & ";" & tenantId)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

    Private Sub NewTokens()
        accessToken = Guid.NewGuid.ToString("N")
        refreshToken = Guid.NewGuid.ToString("N")
        issued = DateTime.UtcNow
    End Sub

    Private Sub Serve()
        Do While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch
                Exit Do
            End Try
            Try
                Answer(context)
            Catch ex As Exception
                Send(context, 400, "text/plain", ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Send(context As HttpListenerContext, status As Integer, contentType As String, body As Object)
        Dim bytes As Byte() = If(TypeOf body Is Byte(), body, Encoding.UTF8.GetBytes(CStr(body)))
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        Dim body As String = New StreamReader(request.InputStream).ReadToEnd()
        Dim path As String = request.Url.AbsolutePath.Trim("/"c)
        If path = "" Then
            Send(context, 200, "text/plain", "Xero stand-in")
        ElseIf path = "connect/token" Then
            Token(context, body)
        ElseIf Not path.StartsWith("api.xro/2.0/") Then
            Send(context, 404, "text/plain", "Not found")
        ElseIf request.Headers("Authorization") <> "Bearer " & accessToken OrElse DateTime.UtcNow - issued > tokenLife Then
            Send(context, 401, "application/json", "{""Type"":null,""Title"":""Unauthorized"",""Status"":401,""Detail"":""TokenExpired: token expired or unknown""}")
        ElseIf request.Headers("Xero-tenant-id") <> tenantId Then
            Send(context, 403, "application/json", "{""Type"":null,""Title"":""Forbidden"",""Status"":403,""Detail"":""AuthenticationUnsuccessful""}")
        ElseIf request.HttpMethod = "GET" Then
            Read(context, path.Substring(12).Split("/"c))
        Else
            ' Every method other than GET lands here and is handled alike. In Xero, PUT only
            ' creates records while POST also updates them, but in this stub a PUT carrying an
            ' existing ID updates the stored record.
            Write(context, path.Substring(12).Split("/"c), body)
        End If
    End Sub

    Private Sub Token(context As HttpListenerContext, body As String)
        Dim form As New Dictionary(Of String, String)
        For Each pair In body.Split("&"c)
            Dim kv = pair.Split({"="c}, 2)
            form(kv(0)) = If(kv.Length > 1, Uri.UnescapeDataString(kv(1).Replace("+", " ")), "")
        Next
        Dim basic As String = If(context.Request.Headers("Authorization"), "")
        Dim client As String() = If(basic.StartsWith("Basic "), Encoding.UTF8.GetString(Convert.FromBase64String(basic.Substring(6))), "").Split(":"c)
        ' Any non-empty client id and secret pass this check, whereas Xero's token service accepts
        ' only the pair registered for the app.
        If client.Length <> 2 OrElse client(0) = "" OrElse client(1) = "" Then
            Send(context, 400, "application/json", "{""error"":""invalid_client""}")
        ElseIf Not form.ContainsKey("grant_type") OrElse form("grant_type") <> "refresh_token" OrElse Not form.ContainsKey("refresh_token") OrElse form("refresh_token") <> refreshToken Then
            Send(context, 400, "application/json", "{""error"":""invalid_grant""}")
        Else
            NewTokens()
            Send(context, 200, "application/json", String.Format("{{""access_token"":""{0}"",""expires_in"":{1},""token_type"":""Bearer"",""refresh_token"":""{2}""}}",
                                                                  accessToken, CInt(tokenLife.TotalSeconds), refreshToken))
        End If
    End Sub

#Region "Records"
    Private Function Collection(name As String) As XmlElement
        Dim list As XmlElement = data.DocumentElement(name)
        If list Is Nothing Then list = data.DocumentElement.AppendChild(data.CreateElement(name))
        Return list
    End Function

    Private Function Records(name As String) As List(Of XmlElement)
        Return Collection(name).ChildNodes.OfType(Of XmlElement).ToList()
    End Function

    ''' <summary>
    ''' Contacts gives Contact, Currencies gives Currency.
    ''' </summary>
    Private Shared Function ElementName(collectionName As String) As String
        If collectionName.EndsWith("ies") Then Return collectionName.Substring(0, collectionName.Length - 3) & "y"
        Return collectionName.Substring(0, collectionName.Length - 1)
    End Function

    ''' <summary>
    ''' The record whose ID, or number (INV-0001...), is key.
    ''' </summary>
    Private Function Find(collectionName As String, key As String) As XmlElement
        If String.IsNullOrEmpty(key) Then Return Nothing
        Dim name = ElementName(collectionName)
        Return Records(collectionName).FirstOrDefault(Function(r) String.Equals(Text(r, name & "ID"), key, StringComparison.OrdinalIgnoreCase) OrElse Text(r, name & "Number") = key)
    End Function

    Private Shared Function Text(node As XmlNode, path As String) As String
        Dim found As XmlNode = node.SelectSingleNode(path)
        Return If(found Is Nothing, "", found.InnerText)
    End Function

    Private Shared Sub SetChild(node As XmlNode, name As String, value As String)
        Dim child As XmlNode = node(name)
        If child Is Nothing Then child = node.AppendChild(node.OwnerDocument.CreateElement(name))
        child.InnerText = value
    End Sub

    Private Shared Function Dec(value As String) As Decimal
        Return If(value = "", 0D, Decimal.Parse(value, NumberStyles.Number, Inv))
    End Function

    Private Shared Function Money(value As Decimal) As String
        Return value.ToString("0.00", Inv)
    End Function
#End Region

#Region "Reading"
    Private Sub Read(context As HttpListenerContext, parts As String())
        Dim name As String = If(parts(0) = "Organisation", "Organisations", parts(0))
        Dim query = context.Request.QueryString
        Dim found As List(Of XmlElement)
        If parts.Length > 1 AndAlso parts(1) <> "" Then
            Dim record = Find(name, parts(1))
            If record Is Nothing Then
                Send(context, 404, "text/plain", "The resource you're looking for cannot be found")
                Return
            End If
            If If(context.Request.AcceptTypes, {}).Contains("application/pdf") Then
                Send(context, 200, "application/pdf", Pdf(record))
                Return
            End If
            found = New List(Of XmlElement) From {record}
        Else
            ' The page parameter and the If-Modified-Since header are ignored, so every matching
            ' record comes back. Xero pages such lists and can skip records unchanged since the
            ' given time.
            found = Records(name).Where(Function(r) Matches(r, query("where"))).ToList()
            If query("ContactID") IsNot Nothing Then found = found.Where(Function(r) Text(r, "Contact/ContactID") = query("ContactID")).ToList()
            If query("order") IsNot Nothing Then
                Dim order = query("order").Split(" "c)
                found = found.OrderBy(Function(r) Text(r, order(0).Replace("."c, "/"c)), StringComparer.OrdinalIgnoreCase).ToList()
                If order.Length > 1 AndAlso order(1).ToUpper = "DESC" Then found.Reverse()
            End If
        End If
        SendRecords(context, name, found)
    End Sub

    ''' <summary>
    ''' A where phrase as XeroURLBuilder writes it: clauses joined by &amp;&amp;, which binds
    ''' tighter than ||.
    ''' </summary>
    Private Function Matches(record As XmlElement, where As String) As Boolean
        If String.IsNullOrEmpty(where) Then Return True
        Return where.Split({" || "}, StringSplitOptions.None).Any(
            Function(group) group.Split({" && "}, StringSplitOptions.None).All(Function(c) Holds(record, c.Trim())))
    End Function

    Private Function Holds(record As XmlElement, clauseText As String) As Boolean
        Dim m = Clause.Match(clauseText)
        ' Xero's where filters also accept operators such as !=, > and <, and DateTime values.
        ' Here any clause other than ==, =Guid, Contains, StartsWith or EndsWith throws, and Serve
        ' turns that into a 400.
        If Not m.Success Then Throw New ArgumentException("Unreadable filter: " & clauseText)
        Dim actual = Text(record, m.Groups("path").Value.Replace("."c, "/"c))
        If m.Groups("lower").Success Then actual = actual.ToLowerInvariant()
        If m.Groups("equals").Success Then Return actual = m.Groups("equals").Value
        If m.Groups("guid").Success Then Return String.Equals(actual, m.Groups("guid").Value, StringComparison.OrdinalIgnoreCase)
        Dim value = m.Groups("value").Value
        Select Case m.Groups("method").Value
            Case "Contains"
                Return actual.Contains(value)
            Case "StartsWith"
                Return actual.StartsWith(value, StringComparison.Ordinal)
            Case Else
                Return actual.EndsWith(value, StringComparison.Ordinal)
        End Select
    End Function

    Private Sub SendRecords(context As HttpListenerContext, name As String, found As IEnumerable(Of XmlElement))
        Dim reply As New XmlDocument
        Dim root = reply.AppendChild(reply.CreateElement("Response"))
        root.AppendChild(reply.CreateElement("Status")).InnerText = "OK"
        Dim list = root.AppendChild(reply.CreateElement(name))
        For Each record In found
            list.AppendChild(reply.ImportNode(record, True))
        Next
        Send(context, 200, "application/xml", reply.OuterXml)
    End Sub

    ''' <summary>
    ''' A one-page PDF that shows the record's number and total.
    ''' </summary>
    Private Function Pdf(record As XmlElement) As Byte()
        Dim number = Text(record, record.Name & "Number")
        Dim line = (record.Name & " " & If(number = "", Text(record, record.Name & "ID"), number) & "  Total " & Text(record, "Total")).Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
        Dim content = "BT /F1 18 Tf 72 720 Td (" & line & ") Tj ET"
        Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>",
                       "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                       "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 5 0 R >> >> /Contents 4 0 R >>",
                       "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream",
                       "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim pdfText As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Length - 1
            offsets.Add(pdfText.Length)
            pdfText.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = pdfText.Length
        pdfText.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset In offsets
            pdfText.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        pdfText.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.ASCII.GetBytes(pdfText.ToString())
    End Function
#End Region

#Region "Writing"
    Private Sub Write(context As HttpListenerContext, parts As String(), body As String)
        Dim name = parts(0)
        If parts.Length > 2 AndAlso parts(2) = "Email" Then
            Dim invoice = Find(name, parts(1))
            If invoice Is Nothing Then
                Send(context, 404, "text/plain", "The resource you're looking for cannot be found")
            Else
                ' Xero's Email call sends the invoice to the contact. Here nothing is sent; the
                ' invoice is only marked SentToContact.
                SetChild(invoice, "SentToContact", "true")
                Send(context, 204, "text/plain", "")
            End If
            Return
        End If
        Dim sent As New XmlDocument
        sent.LoadXml(body)
        Dim elements = sent.DocumentElement.ChildNodes.OfType(Of XmlElement).ToList()
        If parts.Length > 2 AndAlso parts(2) = "Allocations" Then
            Allocate(context, Find(name, parts(1)), elements)
            Return
        End If
        Dim problems = elements.Select(Function(e) New KeyValuePair(Of XmlElement, String)(e, Problem(name, e))).Where(Function(p) p.Value IsNot Nothing).ToList()
        If problems.Count > 0 Then
            SendValidation(context, problems)
        Else
            SendRecords(context, name, elements.Select(Function(e) Save(name, e)).ToList())
        End If
    End Sub

    ''' <summary>
    ''' Why Xero would refuse this element, or Nothing.
    ''' </summary>
    Private Function Problem(name As String, element As XmlElement) As String
        Dim id = Text(element, ElementName(name) & "ID")
        If id <> "" AndAlso Find(name, id) Is Nothing Then Return ElementName(name) & " " & id & " could not be found"
        If name = "Contacts" AndAlso (id = "" OrElse element("Name") IsNot Nothing) AndAlso Text(element, "Name").Trim() = "" Then
            Return "The contact name must be specified"
        End If
        Dim contactID = Text(element, "Contact/ContactID")
        If contactID <> "" AndAlso Find("Contacts", contactID) Is Nothing Then Return "The contact with ContactID " & contactID & " could not be found"
        If name = "Payments" Then
            Dim invoice = PaidInvoice(element)
            If invoice Is Nothing Then Return "Invoice could not be found"
            If Dec(Text(element, "Amount")) > Dec(Text(invoice, "AmountDue")) Then Return "Payment amount exceeds the amount outstanding on this document"
        End If
        Return Nothing
    End Function

    Private Function PaidInvoice(payment As XmlElement) As XmlElement
        Return If(Find("Invoices", Text(payment, "Invoice/InvoiceID")), Find("Invoices", Text(payment, "Invoice/InvoiceNumber")))
    End Function

    Private Sub SendValidation(context As HttpListenerContext, problems As IEnumerable(Of KeyValuePair(Of XmlElement, String)))
        Dim reply As New XmlDocument
        Dim root = reply.AppendChild(reply.CreateElement("ApiException"))
        SetChild(root, "ErrorNumber", "10")
        SetChild(root, "Type", "ValidationException")
        SetChild(root, "Message", "A validation exception occurred")
        Dim elements = root.AppendChild(reply.CreateElement("Elements"))
        For Each p In problems
            Dim item = elements.AppendChild(reply.CreateElement("DataContractBase"))
            For Each child As XmlNode In p.Key.ChildNodes
                item.AppendChild(reply.ImportNode(child, True))
            Next
            Dim errorItem = item.AppendChild(reply.CreateElement("ValidationErrors")).AppendChild(reply.CreateElement("ValidationError"))
            SetChild(errorItem, "Message", p.Value)
        Next
        Send(context, 400, "application/xml", reply.OuterXml)
    End Sub

    ''' <summary>
    ''' Creates the record, or updates the stored one that has its ID, and returns the stored one.
    ''' </summary>
    Private Function Save(name As String, element As XmlElement) As XmlElement
        Dim singular = ElementName(name)
        Dim record = Find(name, Text(element, singular & "ID"))
        Dim isNew = record Is Nothing
        If isNew Then
            record = data.ImportNode(element, True)
            record.PrependChild(data.CreateElement(singular & "ID")).InnerText = Guid.NewGuid.ToString
            If Prefixes.ContainsKey(name) AndAlso Text(record, singular & "Number") = "" Then
                SetChild(record, singular & "Number", Prefixes(name) & "-" & (Records(name).Count + 1).ToString("0000"))
            End If
            If name = "Contacts" Then
                SetChild(record, "ContactStatus", "ACTIVE")
            ElseIf Text(record, "Status") = "" Then
                SetChild(record, "Status", If(name = "Payments" OrElse name = "BankTransactions", "AUTHORISED", "DRAFT"))
            End If
            Collection(name).AppendChild(record)
        Else
            For Each child In element.ChildNodes.OfType(Of XmlElement).ToList()
                Dim copy = data.ImportNode(child, True)
                If record(child.Name) Is Nothing Then record.AppendChild(copy) Else record.ReplaceChild(copy, record(child.Name))
            Next
        End If
        SetChild(record, "UpdatedDateUTC", DateTime.UtcNow.ToString("s", Inv))
        Dim contact = record("Contact")
        If contact IsNot Nothing AndAlso Text(contact, "ContactID") <> "" Then
            record.ReplaceChild(Find("Contacts", Text(contact, "ContactID")).CloneNode(True), contact)
        End If
        If name = "Contacts" Then NormaliseContact(record)
        If record("LineItems") IsNot Nothing Then AddTotals(name, record)
        If isNew AndAlso name = "Payments" Then Pay(record)
        If isNew AndAlso name = "BankTransactions" AndAlso Text(record, "Type").EndsWith("-PREPAYMENT") Then AddPrepayment(record)
        Return record
    End Function

    ''' <summary>
    ''' Xero always sends a contact's POBOX and STREET addresses and its DDI, DEFAULT, FAX and
    ''' MOBILE phones, in that order, blank where they are not set.
    ''' </summary>
    Private Sub NormaliseContact(contact As XmlElement)
        Order(contact, "Addresses", "Address", "AddressType", {"POBOX", "STREET"})
        Order(contact, "Phones", "Phone", "PhoneType", {"DDI", "DEFAULT", "FAX", "MOBILE"})
    End Sub

    Private Sub Order(parent As XmlElement, listName As String, itemName As String, typeName As String, types As String())
        If parent(listName) Is Nothing Then parent.AppendChild(data.CreateElement(listName))
        Dim list As XmlElement = parent(listName)
        Dim items = list.ChildNodes.OfType(Of XmlElement).ToList()
        list.RemoveAll()
        For Each type In types
            Dim item = items.FirstOrDefault(Function(i) Text(i, typeName).ToUpper = type)
            If item Is Nothing Then
                item = data.CreateElement(itemName)
                SetChild(item, typeName, type)
            End If
            list.AppendChild(item)
            items.Remove(item)
        Next
        For Each item In items
            list.AppendChild(item)
        Next
    End Sub

    ''' <summary>
    ''' Each line's amount is Quantity x UnitAmount less DiscountRate, or its LineAmount; tax comes
    ''' from its TaxType's rate as the LineAmountTypes say.
    ''' </summary>
    Private Sub AddTotals(name As String, record As XmlElement)
        Dim mode = Text(record, "LineAmountTypes").ToLower
        Dim subTotal, totalTax As Decimal
        For Each line As XmlElement In record.SelectNodes("LineItems/LineItem")
            Dim amount As Decimal
            If Text(line, "Quantity") <> "" AndAlso Text(line, "UnitAmount") <> "" Then
                amount = Dec(Text(line, "Quantity")) * Dec(Text(line, "UnitAmount")) * (1 - Dec(Text(line, "DiscountRate")) / 100)
            Else
                amount = Dec(Text(line, "LineAmount"))
            End If
            amount = Math.Round(amount, 2)
            Dim taxRate = Records("TaxRates").FirstOrDefault(Function(t) Text(t, "TaxType") = Text(line, "TaxType"))
            Dim rate As Decimal = If(taxRate Is Nothing OrElse mode = "notax", 0D, Dec(Text(taxRate, "EffectiveRate")))
            Dim tax As Decimal = If(mode = "inclusive", Math.Round(amount - amount / (1 + rate / 100), 2), Math.Round(amount * rate / 100, 2))
            subTotal += If(mode = "inclusive", amount - tax, amount)
            totalTax += tax
            SetChild(line, "LineAmount", Money(amount))
            SetChild(line, "TaxAmount", Money(tax))
        Next
        Dim total = subTotal + totalTax
        SetChild(record, "SubTotal", Money(subTotal))
        SetChild(record, "TotalTax", Money(totalTax))
        SetChild(record, "Total", Money(total))
        If name = "Invoices" Then
            Dim paid = Dec(Text(record, "AmountPaid")), credited = Dec(Text(record, "AmountCredited"))
            SetChild(record, "AmountDue", Money(total - paid - credited))
            SetChild(record, "AmountPaid", Money(paid))
            SetChild(record, "AmountCredited", Money(credited))
        ElseIf name = "CreditNotes" Then
            Dim allocated = record.SelectNodes("Allocations/Allocation/Amount").OfType(Of XmlNode).Sum(Function(a) Dec(a.InnerText))
            SetChild(record, "RemainingCredit", Money(total - allocated))
        End If
    End Sub

    ''' <summary>
    ''' Takes amount off what the invoice owes, adds it to field (AmountPaid or AmountCredited) and
    ''' marks the invoice PAID when nothing is left.
    ''' </summary>
    Private Sub Settle(invoice As XmlElement, amount As Decimal, field As String)
        Dim due = Dec(Text(invoice, "AmountDue")) - amount
        SetChild(invoice, "AmountDue", Money(due))
        SetChild(invoice, field, Money(Dec(Text(invoice, field)) + amount))
        If due = 0 Then SetChild(invoice, "Status", "PAID")
    End Sub

    Private Sub Pay(payment As XmlElement)
        Dim invoice = PaidInvoice(payment)
        Settle(invoice, Dec(Text(payment, "Amount")), "AmountPaid")
        Dim summary = data.CreateElement("Invoice")
        For Each field In {"InvoiceID", "InvoiceNumber", "Type"}
            SetChild(summary, field, Text(invoice, field))
        Next
        summary.AppendChild(invoice("Contact").CloneNode(True))
        payment.ReplaceChild(summary, payment("Invoice"))
        If invoice("Payments") Is Nothing Then invoice.AppendChild(data.CreateElement("Payments"))
        Dim paid = invoice("Payments").AppendChild(data.CreateElement("Payment"))
        For Each field In {"PaymentID", "Date", "Amount"}
            SetChild(paid, field, Text(payment, field))
        Next
    End Sub

    Private Sub AddPrepayment(bankTransaction As XmlElement)
        Dim prepayment = data.CreateElement("Prepayment")
        Dim id = Guid.NewGuid.ToString
        SetChild(prepayment, "PrepaymentID", id)
        For Each field In {"Type", "Contact", "Date", "Reference", "LineAmountTypes", "LineItems", "SubTotal", "TotalTax", "Total"}
            If bankTransaction(field) IsNot Nothing Then prepayment.AppendChild(bankTransaction(field).CloneNode(True))
        Next
        SetChild(prepayment, "RemainingCredit", Text(bankTransaction, "Total"))
        SetChild(prepayment, "Status", "AUTHORISED")
        Collection("Prepayments").AppendChild(prepayment)
        SetChild(bankTransaction, "PrepaymentID", id)
    End Sub

    ''' <summary>
    ''' Allocates a credit note's or prepayment's credit to invoices.
    ''' </summary>
    Private Sub Allocate(context As HttpListenerContext, note As XmlElement, allocations As List(Of XmlElement))
        If note Is Nothing Then
            Send(context, 404, "text/plain", "The resource you're looking for cannot be found")
            Return
        End If
        Dim left = Dec(Text(note, "RemainingCredit"))
        Dim problems As New List(Of KeyValuePair(Of XmlElement, String))
        For Each allocation In allocations
            Dim invoice = Find("Invoices", Text(allocation, "Invoice/InvoiceID"))
            Dim amount = Dec(Text(allocation, "Amount"))
            If invoice Is Nothing Then
                problems.Add(New KeyValuePair(Of XmlElement, String)(allocation, "Invoice could not be found"))
            ElseIf amount > Dec(Text(invoice, "AmountDue")) Then
                problems.Add(New KeyValuePair(Of XmlElement, String)(allocation, "The amount allocated is more than the amount due on the invoice"))
            ElseIf amount > left Then
                problems.Add(New KeyValuePair(Of XmlElement, String)(allocation, "The amount allocated is more than the credit remaining"))
            End If
            left -= amount
        Next
        If problems.Count > 0 Then
            SendValidation(context, problems)
            Return
        End If
        If note("Allocations") Is Nothing Then note.AppendChild(data.CreateElement("Allocations"))
        For Each allocation In allocations
            Settle(Find("Invoices", Text(allocation, "Invoice/InvoiceID")), Dec(Text(allocation, "Amount")), "AmountCredited")
            note("Allocations").AppendChild(data.ImportNode(allocation, True))
        Next
        SetChild(note, "RemainingCredit", Money(left))
        If left = 0 Then SetChild(note, "Status", "PAID")
        SendRecords(context, "Allocations", note("Allocations").ChildNodes.OfType(Of XmlElement))
    End Sub
#End Region

End Class

Module Program
    ''' <summary>
    ''' XeroStandIn port data-file token-file [access token seconds]
    ''' </summary>
    Sub Main(args As String())
        Using New XeroStandIn(CInt(args(0)), args(1), args(2), If(args.Length > 3, CInt(args(3)), 1800))
            Console.WriteLine("Xero stand-in on http://127.0.0.1:" & args(0) & "/")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
