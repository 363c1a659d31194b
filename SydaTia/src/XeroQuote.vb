' Maps quote records between XML and objects. A XeroQuote is built either from a contact, as a new
' draft, or from an XML node, which it keeps and parses, with each LineItem becoming a
' XeroQuoteLine. ToXml rebuilds a Quote element from the current properties and asks each line to
' append itself through WriteTo. Status is written only when it differs from the value captured at
' load. TaxRateList parses TaxRate nodes from a response document and offers filtering by account
' class and lookup by TaxType.
Imports System.Xml

Public Class XeroQuote

    Public Property Contact As XeroContact
    Public Property [Date] As Date
    Public Property LineItems As New List(Of XeroQuoteLine)
    Public Property ExpiryDate As Date
    ''' <summary>
    ''' Starts as NotSpecified; only the contact constructor moves it to Draft, and the XML
    ''' constructor overwrites it with the loaded value.
    ''' </summary>
    Public Property Status As XeroQuoteStatusCode = XeroQuoteStatusCode.NotSpecified
    ''' <summary>
    ''' If the StatusOnLoad is not set it will cause errors when 
    ''' adding lineitems or updating. If you set the status of a 
    ''' quote to something other than Draft you have to change it 
    ''' to Draft and update then change it back to your desired 
    ''' state and update.
    ''' </summary>
    Private Property StatusOnLoad As XeroQuoteStatusCode = XeroQuoteStatusCode.NotSpecified
    Public Property LineAmountTypes As XeroLineAmountType
    Public Property SubTotal As String
    Public Property TotalTax As String
    Public Property Total As String
    Public Property TotalDiscount As String
    Public Property UpdatedDateUTC As String
    Public Property CurrencyCode As String
    Public Property CurrencyRate As String
    Public Property QuoteID As String
    Public Property QuoteNumber As String
    Public Property Reference As String
    Public Property BrandingThemeID As String
    Public Property Title As String
    Public Property Summary As String
    Public Property Terms As String

    ''' <summary>
    ''' Holds the node given to the XML constructor and is handed back unchanged by GetXml; it stays
    ''' Nothing for the other constructors.
    ''' </summary>
    Private QuoteXml As XmlNode

    Sub New()
    End Sub

    ''' <summary>
    ''' Copies only ContactID and Name into a new XeroContact. StatusOnLoad stays NotSpecified here,
    ''' so ToXml always emits Status Draft for a quote made this way.
    ''' </summary>
    Public Sub New(contact As XeroContact)
        Me.Contact = New XeroContact() With {
            .ContactID = contact.ContactID,
            .Name = contact.Name
        }
        Me.Date = DateTime.Now
        Me.Status = XeroQuoteStatusCode.Draft
    End Sub

    ''' <summary>
    ''' Absent elements fall back to DateTime.MinValue or an empty string, and ToXml later skips
    ''' those MinValue dates because their Year is 1.
    ''' </summary>
    Public Sub New(xml As XmlNode)
        QuoteXml = xml
        With xml
            Me.Contact = New XeroContact(.Item("Contact"))
            Me.Date = .GetDate("Date", DateTime.MinValue)
            Me.LoadLineItems(xml)
            Me.ExpiryDate = .GetDate("ExpiryDate", DateTime.MinValue)

            ' StatusOnLoad must be captured right after Status is read, so ToXml can tell whether
            ' the caller changed it.
            Me.Status = CType(.GetIntEnum("Status", GetType(XeroQuoteStatusCode), 0), XeroQuoteStatusCode)
            StatusOnLoad = Status
            Me.LineAmountTypes = CType(.GetIntEnum("LineAmountTypes", GetType(XeroLineAmountType), 0), XeroLineAmountType)
            Me.SubTotal = .GetText("SubTotal", "")
            Me.TotalTax = .GetText("TotalTax", "")
            Me.Total = .GetText("Total", "")
            Me.TotalDiscount = .GetText("TotalDiscount", "")
            Me.UpdatedDateUTC = .GetText("UpdatedDateUTC", "")
            Me.CurrencyCode = .GetText("CurrencyCode", "")
            Me.CurrencyRate = .GetText("CurrencyRate", "")
            Me.QuoteID = .GetText("QuoteID", "")
            Me.QuoteNumber = .GetText("QuoteNumber", "")
            Me.Reference = .GetText("Reference", "")
            Me.BrandingThemeID = .GetText("BrandingThemeID", "")
            Me.Title = .GetText("Title", "")
            Me.Summary = .GetText("Summary", "")
            Me.Terms = .GetText("Terms", "")
        End With
    End Sub

    Private Sub LoadLineItems(xml As XmlNode)
        ' The path is relative to the given node, so with no LineItems/LineItem children the list
        ' just stays empty.
        For Each xnLineItem As XmlNode In xml.SelectNodes("LineItems/LineItem")
            Me.LineItems.Add(New XeroQuoteLine(xnLineItem))
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh document on each call and returns only the Quote element's OuterXml; the
    ''' loaded QuoteXml is not reused.
    ''' </summary>
    Friend Function ToXml() As String
        Dim xml As New XmlDocument
        Dim xnQuote As XmlNode
        xnQuote = xml.AddNewChild("Quote")
        With xnQuote
            .SetText("QuoteID", QuoteID, False)
            .SetText("QuoteNumber", QuoteNumber, True)
            .AddNewChild("Contact").SetText("ContactID", Contact.ContactID, True)
            ' A year of 1 marks DateTime.MinValue, the load default, so an absent Date or a new
            ' quote's unset ExpiryDate produces no element.
            If Me.Date.Year > 1 Then .SetText("Date", Me.Date.ToString("yyyy-MM-dd"), True)
            ' For example, a quote loaded as Draft and left as Draft sends no Status element,
            ' while changing it to another status sends the new name.
            If Status <> StatusOnLoad Then
                .SetText("Status", Status.ToString, True)
            End If
            If ExpiryDate.Year > 1 Then .SetText("ExpiryDate", ExpiryDate.ToString("yyyy-MM-dd"), True)
            .SetText("LineAmountTypes", LineAmountTypes.ToString, True)
            .SetText("CurrencyCode", CurrencyCode, False)
            .SetText("Reference", Reference, True)
            .SetText("BrandingThemeID", BrandingThemeID, False)
            .SetText("Title", Title, False)
            .SetText("Summary", Summary, False)
            .SetText("Terms", Terms, False)
        End With

        ' The LineItems element is added even when there are no lines, so the output then holds an
        ' empty LineItems.
        Dim xnLines As XmlNode = xnQuote.AddNewChild("LineItems")
        For Each ql As XeroQuoteLine In LineItems
            ql.WriteTo(xnLines)
        Next
        Return xnQuote.OuterXml
    End Function

    Friend Function GetXml() As XmlNode
        Return QuoteXml
    End Function

End Class

''' <summary>
''' One quote line, with amounts kept as the raw strings read or set, so parsing happens only in the
''' helper members.
''' </summary>
Public Class XeroQuoteLine
    Public Property Description As String
    Public Property Quantity As String
    Public Property UnitAmount As String
    Public Property ItemCode As String
    Public Property AccountCode As String
    Public ReadOnly Property LineItemID As String
    Public Property TaxType As String
    Public Property TaxAmount As String
    ''' <summary>
    ''' The LineAmount is only required when you are not providing the 
    ''' UnitAmount and Quantity.  That is for time entry when you record
    ''' X number hours at $Y rate you provide the UnitAmount and hours(Quantity).
    ''' </summary>
    Public Property LineAmount As String
    Public Property DiscountRate As String
    Public Property Tracking As New List(Of TrackingCategory)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Every field defaults to an empty string when its element is missing, and tracking entries
    ''' keep their IDs as well as Name and Option.
    ''' </summary>
    Public Sub New(xnLineItem As XmlNode)
        With xnLineItem
            _LineItemID = .GetText("LineItemID", "")
            Me.Description = .GetText("Description", "")
            Me.Quantity = .GetText("Quantity", "")
            Me.UnitAmount = .GetText("UnitAmount", "")
            Me.ItemCode = .GetText("ItemCode", "")
            Me.AccountCode = .GetText("AccountCode", "")
            _LineItemID = .GetText("LineItemID", "")
            Me.TaxType = .GetText("TaxType", "")
            Me.TaxAmount = .GetText("TaxAmount", "")
            Me.LineAmount = .GetText("LineAmount", "")
            Me.DiscountRate = .GetText("DiscountRate", "")

            For Each xn As XmlNode In xnLineItem.SelectNodes("Tracking/TrackingCategory")
                Me.Tracking.Add(New TrackingCategory With {
                    .TrackingCategoryID = xn.GetText("TrackingCategoryID", ""),
                    .TrackingOptionID = xn.GetText("TrackingOptionID", ""),
                    .Name = xn.GetText("Name", ""),
                    .Option = xn.GetText("Option", "")
                })
            Next
        End With
    End Sub

    ''' <summary>
    ''' Whole numbers lose their decimals and others get two places, e.g. "2.000" gives "2" and
    ''' "2.5" gives "2.50"; empty or unparseable text is returned as it is.
    ''' </summary>
    Public Overloads Property FormattedQuantity As String
        Get
            If String.IsNullOrEmpty(Quantity) Then Return Me.Quantity
            Dim qty As Decimal
            If Decimal.TryParse(Me.Quantity, qty) = False Then Return Me.Quantity
            If qty = CType(qty, Int32) Then
                Return qty.ToString("0")
            Else
                Return qty.ToString("0.00")
            End If
        End Get
        Set(value As String)
            Me.Quantity = value
        End Set
    End Property

    ''' <summary>
    ''' A positive LineAmount decides at once. Otherwise Quantity times UnitAmount must be positive,
    ''' e.g. "3" and "10" give 30 and True, while LineAmount "0" with an empty Quantity gives False.
    ''' </summary>
    Public ReadOnly Property HasAmount As Boolean
        Get
            Dim ln As Decimal
            If String.IsNullOrEmpty(Me.LineAmount) = False Then
                If Decimal.TryParse(Me.LineAmount, ln) Then
                    If ln > 0 Then Return True
                End If
            End If

            Dim qty, unitAmount As Decimal
            If Decimal.TryParse(Me.Quantity, qty) Then
                If Decimal.TryParse(Me.UnitAmount, unitAmount) Then
                    Dim lineAmount = qty * unitAmount
                    If lineAmount > 0 Then Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Empty or unparseable Quantity counts as 1, so callers multiplying by it get the unit amount.
    ''' </summary>
    Public Function GetQuantity() As Decimal
        Dim amount As Decimal
        If Decimal.TryParse(Quantity, amount) = False Then amount = 1
        Return amount
    End Function

    ''' <summary>
    ''' WriteTo emits LineAmount only when this is True; otherwise the line is described by its
    ''' quantity and unit amount alone.
    ''' </summary>
    Public Property UseLineAmount As Boolean = False

    ''' <summary>
    ''' An existing category with this name gets the new option even when that option is empty. A
    ''' new category is added only for a non-empty option, and an empty name does nothing.
    ''' </summary>
    Public Sub SetTrackingCategory(name As String, [option] As String)
        If String.IsNullOrEmpty(name) Then Return
        Dim tc As TrackingCategory = FindTrackingCategory(name)
        If Not tc Is Nothing Then
            tc.Option = [option]
        Else
            If Not String.IsNullOrEmpty([option]) Then
                Me.Tracking.Add(New TrackingCategory With {.Name = name, .Option = [option]})
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the first entry whose Name matches, or Nothing, so SetTrackingCategory updates the
    ''' earliest duplicate.
    ''' </summary>
    Public Function FindTrackingCategory(name As String) As TrackingCategory
        For Each tc As TrackingCategory In Me.Tracking
            If tc.Name = name Then Return tc
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' LineItemID is not written, and tracking entries carry only Name and Option, never their IDs.
    ''' </summary>
    Friend Sub WriteTo(quoteLines As XmlNode)
        With quoteLines.AddNewChild("LineItem")
            .SetText("ItemCode", Me.ItemCode, False)
            .SetText("Description", Me.Description, True)
            .SetText("Quantity", Me.Quantity, False)
            .SetText("UnitAmount", Me.UnitAmount, False)
            .SetText("DiscountRate", Me.DiscountRate, False)
            .SetText("AccountCode", Me.AccountCode, False)
            .SetText("TaxType", Me.TaxType, False)

            If UseLineAmount = True Then
                .SetText("LineAmount", Me.LineAmount, True)
            End If

            Dim xnTracking As XmlNode
            If Me.Tracking.Count > 0 Then
                xnTracking = .AddNewChild("Tracking")
                For Each tc In Me.Tracking
                    With xnTracking.AddNewChild("TrackingCategory")
                        .SetText("Name", tc.Name, True)
                        .SetText("Option", tc.Option, True)
                    End With
                Next
            End If
        End With
    End Sub

    Public Class TrackingCategory
        Public Property TrackingCategoryID As String = ""
        Public Property TrackingOptionID As String = ""
        Public Property Name As String = ""
        Public Property [Option] As String = ""
    End Class

End Class

''' <summary>
''' A list of tax rates that also keeps the document it was last loaded from.
''' </summary>
Public Class TaxRateList
    Inherits List(Of XeroTaxRate)
    Private taxRates As XmlDocument

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(xml As XmlDocument)
        Me.LoadXml(xml)
    End Sub

    ''' <summary>
    ''' Appends to whatever the list already holds, so loading twice duplicates entries. Any
    ''' exception during parsing is caught and leaves the rates added before it.
    ''' </summary>
    Public Sub LoadXml(xml As XmlDocument)
        taxRates = xml
        Try
            For Each xnTaxRate As XmlNode In xml.SelectNodes("Response/TaxRates/TaxRate")
                Me.Add(New XeroTaxRate(xnTaxRate))
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects first and removes afterwards, because removing from the list inside its own For
    ''' Each would break the enumeration. The check trims and upper-cases, so " active " counts as
    ''' active.
    ''' </summary>
    Public Sub RemoveNonActiveTaxRates()
        Dim l As New List(Of XeroTaxRate)
        For Each tx As XeroTaxRate In Me
            If tx.Status.ToUpper.Trim <> "ACTIVE" Then l.Add(tx)
        Next
        For Each tx As XeroTaxRate In l
            Remove(tx)
        Next
    End Sub

    ''' <summary>
    ''' This property gets a TaxRate of TaxRate in Xero
    ''' </summary>
    ''' <param name="taxRateType"></param>
    ''' <remarks>
    ''' The key to lookup is both in the name of a TaxRate "Tax Account ['Low Income Superannuation']"
    ''' and the TaxType property of the TaxRate.
    ''' </remarks>
    Default Public Overloads ReadOnly Property Item(taxRateType As String) As XeroTaxRate
        Get
            ' Matches on TaxType alone and returns the first hit, or Nothing when no rate has that
            ' type.
            For Each txr In Me
                If txr.TaxType = taxRateType Then Return txr
            Next
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Builds a new list on each call, and a rate may appear in the lists for several classes. A
    ''' class type with no case here gives an empty list.
    ''' </summary>
    Public Function GetListByClassType(type As XeroAccountClassType) As TaxRateList
        Dim l As New TaxRateList
        For Each txr In Me
            Select Case type
                Case XeroAccountClassType.ASSET
                    If txr.CanApplyToAssets Then l.Add(txr)
                Case XeroAccountClassType.EQUITY
                    If txr.CanApplyToEquity Then l.Add(txr)
                Case XeroAccountClassType.EXPENSE
                    If txr.CanApplyToExpenses Then l.Add(txr)
                Case XeroAccountClassType.LIABILITY
                    If txr.CanApplyToLiabilities Then l.Add(txr)
                Case XeroAccountClassType.REVENUE
                    If txr.CanApplyToRevenue Then l.Add(txr)
            End Select
        Next
        Return l
    End Function
End Class
