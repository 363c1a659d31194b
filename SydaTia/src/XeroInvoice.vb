' Converts an invoice XML node into typed properties and turns those properties back into an
' Invoice XML string; XeroInvoiceLine does the same for each LineItem. The XML constructor reads
' scalar fields through an XmlIndexer, then builds the contact, line items and payments from the
' node itself. It keeps that node in invoiceXml, which LoadPayments and the public
' LoadInvoiceLines overload read later. The second constructor starts an empty draft with today's
' date for building an invoice in code. ToXml writes the fields back, followed by the contact and
' the serialized lines.
Imports System.Xml

Public Class XeroInvoice

  Public Property Type As XeroInvoiceType
  Public Property Contact As XeroContact
  Public Property [Date] As DateTime
  Public Property DueDate As DateTime
  Public Property LineAmountTypes As XeroLineAmountType
  Public ReadOnly Property LineItems As New List(Of XeroInvoiceLine)
  Public Property InvoiceNumber As String
  Public Property Reference As String
  Public Property BrandingThemeID As String
  Public Property CurrencyCode As String
  Public Property CurrencyRate As String
  Public Property Status As XeroInvoiceStatusCode
  Public Property SentToContact As Boolean
  Public Property SubTotal As String
  Public Property TotalTax As String
  Public Property Total As String
  Public Property InvoiceID As String
  Public Property Payments As New List(Of XeroPayment)
  Public Property AmountDue As String
  Public Property AmountPaid As String
  Public Property AmountCredited As String
  Public Property UpdatedDateUTC As String

  ''' <summary>
  ''' Source node from the XML constructor; Nothing for invoices made with the type/contact
  ''' constructor, so such an instance cannot be the source passed to LoadInvoiceLines.
  ''' </summary>
  Private invoiceXml As XmlNode
  Public Sub New(xml As XmlNode)
    Dim xi = New XmlIndexer(xml.OuterXml, 1)
    invoiceXml = xml
    With xi
      ' TryParseEnum matches the name ignoring case, so "draft" gives DRAFT; an empty or unknown
      ' value gives the enum's 0 member.
      Type = CType(TryParseEnum(.Item("Type", ""), GetType(XeroInvoiceType)), XeroInvoiceType)
      Contact = New XeroContact(GetContactXml(xml))
      ' A missing or unparseable date leaves the default DateTime (year 1), which AddDate later
      ' skips, so the element stays absent on output.
      [Date] = TryParseDate(.Item("Date", ""))
      DueDate = TryParseDate(.Item("DueDate", ""))
      LineAmountTypes = CType(TryParseEnum(.Item("LineAmountTypes", ""), GetType(XeroLineAmountType)), XeroLineAmountType)
      LoadInvoiceLines(xml)
      InvoiceNumber = .Item("InvoiceNumber", "")
      Reference = .Item("Reference", "")
      BrandingThemeID = .Item("BrandingThemeID", "")
      CurrencyCode = .Item("CurrencyCode", "")
      CurrencyRate = .Item("CurrencyRate", "")
      Status = CType(TryParseEnum(.Item("Status", ""), GetType(XeroInvoiceStatusCode)), XeroInvoiceStatusCode)
      ' TryParse sets SentToContact to False when the text is empty or not "true"/"false".
      Boolean.TryParse(.Item("SentToContact", ""), SentToContact)
      SubTotal = .Item("SubTotal", "")
      TotalTax = .Item("TotalTax", "")
      Total = .Item("Total", "")
      InvoiceID = .Item("InvoiceID", "")
      ' Must run after invoiceXml is assigned above, because LoadPayments reads that field rather
      ' than a parameter.
      LoadPayments()

      AmountDue = .Item("AmountDue", "")
      AmountPaid = .Item("AmountPaid", "")
      AmountCredited = .Item("AmountCredited", "")
      UpdatedDateUTC = .Item("UpdatedDateUTC", "")
    End With
  End Sub

  ''' <summary>
  ''' Create a new Xero invoice of given type with a contact (for saving online)
  ''' </summary>
  Public Sub New(type As XeroInvoiceType, contact As XeroContact)
    Me.Type = type
    Me.Contact = contact
    Me.Contact.ContactID = contact.ContactID
    Me.Contact.Name = contact.Name
    Me.Date = DateTime.Now
    Me.Status = XeroInvoiceStatusCode.DRAFT
  End Sub

  ''' <summary>
  ''' Replaces this invoice's lines with those parsed from another instance's source XML, or adds to
  ''' them when append is True. The list is cleared before the ID check, so a mismatch with append
  ''' False still leaves this invoice with no lines.
  ''' </summary>
  Public Sub LoadInvoiceLines(detailedInvoice As XeroInvoice, Optional append As Boolean = False)
    Try
      If Not append Then LineItems.Clear()
      If Not InvoiceID = detailedInvoice.InvoiceID Then Throw New Exception("Invoice ID does not match")
      LoadInvoiceLines(detailedInvoice.invoiceXml)
    Catch ex As Exception
      Throw ex
    End Try
  End Sub

  Private Sub LoadInvoiceLines(xml As XmlNode)
    ' The relative path only finds LineItems elements that are direct children of the given node.
    For Each item As XmlNode In xml.SelectNodes("LineItems/LineItem")
      LineItems.Add(New XeroInvoiceLine(item))
    Next
  End Sub

  Private Sub LoadPayments()
    For Each payment As XmlNode In invoiceXml.SelectNodes("Payments/Payment")
      Payments.Add(New XeroPayment(payment, ""))
    Next
  End Sub

  Private Function GetContactXml(xn As XmlNode) As XmlNode
    Dim xe = TryCast(xn, XmlElement)
    ' For a non-element node, "//Contact" searches from the document root, so it can return a
    ' Contact outside this invoice.
    If xe Is Nothing Then Return xn.SelectSingleNode("//Contact")
    ' Takes the first descendant Contact element; if there is none, the list index returns
    ' Nothing.
    Return xe.GetElementsByTagName("Contact")(0)
  End Function

  Private Function TryParseDate(s As String, Optional [default] As Date = Nothing) As DateTime
    Try
      ' Parsing uses the current culture; any exception falls back to the default.
      Return Date.Parse(s)
    Catch ex As Exception
      Return [default]
    End Try
  End Function
  Private Function TryParseEnum(data As String, enumType As Type, Optional [default] As Integer = 0) As Object
    Try
      ' Enum.Parse also accepts numeric text, so "2" maps to the member with value 2.
      Return [Enum].Parse(enumType, data, True)
    Catch ex As Exception
      Return 0
    End Try
  End Function

  Friend Function Debug_invoiceXml() As XmlNode
    Return invoiceXml
  End Function

  ''' <summary>
  ''' Only some fields are written. Totals other than TotalTax, amounts, CurrencyRate and payments
  ''' are left out. BrandingThemeID, CurrencyCode and InvoiceID are written only when non-empty, so
  ''' a new invoice carries no InvoiceID.
  ''' </summary>
  Public Function ToXml() As String
    Dim xi = New XmlIndexer
    xi.Item("Type", "") = Type.ToString
    AddDate(xi, "Date", [Date])
    AddDate(xi, "DueDate", DueDate)
    xi.Item("LineAmountTypes", "") = LineAmountTypes.ToString
    xi.Item("InvoiceNumber", "") = InvoiceNumber
    xi.Item("TotalTax", "") = TotalTax
    xi.Item("Reference", "") = Reference
    If Not String.IsNullOrEmpty(BrandingThemeID) Then xi.Item("BrandingThemeID", "") = BrandingThemeID
    If Not String.IsNullOrEmpty(CurrencyCode) Then xi.Item("CurrencyCode", "") = CurrencyCode
    xi.Item("Status", "") = Status.ToString
    If Not String.IsNullOrEmpty(InvoiceID) Then xi.Item("InvoiceID", "") = InvoiceID
    xi.Item("SentToContact", "") = SentToContact.ToString.ToLower

    Dim xml As String = "<Invoice>" & xi.ToXml("", False)
    xml += Contact.ToXml("ContactID")

    ' Line items
    xml += "<LineItems>"
    For Each line In LineItems
      ' This changes the line objects themselves, so their DiscountRate stays blank after ToXml
      ' returns.
      If Type = XeroInvoiceType.ACCPAY Then
        ' No discounts for bills; Xero always applies 100% discount to all lines after the first if a discount is applied to line 1
        line.DiscountRate = ""
      End If
      xml += line.ToXml
    Next
    xml += "</LineItems>"

    Return xml & "</Invoice>"
  End Function
  Private Sub AddDate(invoice As XmlIndexer, propertyName As String, dte As DateTime)
    ' Year 1 means the date was never set or could not be parsed, so the element is omitted rather
    ' than written as 0001-01-01.
    If dte.Year = 1 Then Exit Sub
    invoice(propertyName, "") = dte.ToString("yyyy-MM-dd")
  End Sub
End Class

Public Class XeroInvoiceLine
    ''' <summary>
    ''' Set only from XML through its backing field, and never written by ToXml.
    ''' </summary>
    Public ReadOnly Property LineItemID As String
    Public Property ItemCode As String
    Public Property Description As String
    Public Property Quantity As String
    Public Property UnitAmount As String
    Public Property DiscountRate As String
    Public Property AccountCode As String
    Public Property TaxType As String
    Public Property TaxAmount As String
  Public Property LineAmount As String
  Public Property Tracking As New List(Of TrackingCategory)

  Public Sub New()
  End Sub

  Public Sub New(xnLine As XmlNode)
    With xnLine
      _LineItemID = .GetText("LineItemID", "")
      ItemCode = .GetText("ItemCode", "")
      Description = .GetText("Description", "")
      Quantity = .GetText("Quantity", "")
      UnitAmount = .GetText("UnitAmount", "")
      AccountCode = .GetText("AccountCode", "")
      TaxType = .GetText("TaxType", "")
      TaxAmount = .GetText("TaxAmount", "")
      LineAmount = .GetText("LineAmount", "")
      DiscountRate = .GetText("DiscountRate", "")
      For Each xnTrack As XmlNode In xnLine.SelectNodes("Tracking/TrackingCategory")
        Tracking.Add(New TrackingCategory With {
          .Name = xnTrack.GetText("Name", ""),
          .Option = xnTrack.GetText("Option", "")
        })
      Next
    End With
  End Sub

  ''' <summary>
  ''' A positive LineAmount decides the result. Otherwise it falls back to Quantity times
  ''' UnitAmount: with LineAmount "0", Quantity "2" and UnitAmount "5.50", the product 11 gives
  ''' True. If either value does not parse, the result is False.
  ''' </summary>
  Public ReadOnly Property HasAmount As Boolean
    Get
      Dim x As Decimal
      If Not String.IsNullOrEmpty(LineAmount) Then
        If Decimal.TryParse(LineAmount, x) Then
          If x > 0 Then Return True
        End If
      End If
      Dim qty As Decimal
      Dim amt As Decimal
      If Decimal.TryParse(Quantity, qty) AndAlso Decimal.TryParse(UnitAmount, amt) Then
        x = qty * amt
        Return x > 0
      End If
      Return False
    End Get
  End Property
  ''' <summary>
  ''' Controls only whether ToXml writes LineAmount; it is never set from XML.
  ''' </summary>
  Public Property UseLineAmount As Boolean = False

  Public Function GetQuantity() As Decimal
    Dim d As Decimal
    ' A missing or unparseable quantity counts as 1.
    If Not Decimal.TryParse(Me.Quantity, d) Then d = 1
    Return d
  End Function

  ''' <summary>
  ''' An empty name does nothing. An existing category is updated even when the option is empty,
  ''' while a new category is added only when its option is non-empty.
  ''' </summary>
  Public Sub SetTrackingCategory(name As String, [option] As String)
    If String.IsNullOrEmpty(name) Then Return
    Dim xtc = FindTrackingCategory(name)
    If xtc IsNot Nothing Then
      xtc.Option = [option]
    Else
      If Not String.IsNullOrEmpty([option]) Then
        Tracking.Add(New TrackingCategory() With {.Name = name, .Option = [option]})
      End If
    End If
  End Sub
  Public Function FindTrackingCategory(name As String) As TrackingCategory
    For Each xtc In Me.Tracking
      ' The name match is exact and case-sensitive, and the first match is returned.
      If xtc.Name = name Then Return xtc
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Each line is serialized in its own XmlDocument, and the caller joins the OuterXml strings
  ''' inside LineItems.
  ''' </summary>
  Public Function ToXml() As String
    Dim xd As XmlDocument = New XmlDocument
    Dim xn As XmlNode = xd.AddNewChild("LineItem")
    xn.SetText("ItemCode", _ItemCode, False)
    xn.SetText("Description", Description, True)
    xn.SetText("Quantity", Quantity, False)
    xn.SetText("UnitAmount", UnitAmount, False)
    xn.SetText("DiscountRate", DiscountRate, False)
    xn.SetText("TaxAmount", TaxAmount, False)
    xn.SetText("AccountCode", AccountCode, False)
    xn.SetText("TaxType", TaxType, False)
    If UseLineAmount Then
      xn.SetText("LineAmount", LineAmount, True)
    End If

    ' The Tracking element is written only when at least one category exists.
    If Tracking.Count > 0 Then
      With xn.AddNewChild("Tracking")
        For Each xtc In Tracking
          With .AddNewChild("TrackingCategory")
            .SetText("Name", xtc.Name, True)
            .SetText("Option", xtc.Option, True)
          End With
        Next
      End With
    End If
    Return xd.OuterXml
  End Function

  Public Class TrackingCategory
    Public Property Name As String = ""
    Public Property [Option] As String = ""
  End Class

End Class
