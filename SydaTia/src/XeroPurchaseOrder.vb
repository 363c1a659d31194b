Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Runtime.CompilerServices

''' <summary>
''' A purchase order read from API XML or created for a contact. ToXml builds the XML for sending it
''' back.
''' </summary>
Public Class XeroPurchaseOrder

    Private purchaseOrderXml As XmlNode

    Property Contact As XeroContact

    ''' <summary>
    ''' Line Items for the purchase order
    ''' </summary>
    ''' <remarks>Note that this is not populated by default, see LoadLineItems() for more information.</remarks>

    ReadOnly Property LineItems As New List(Of XeroPurchaseOrderLine)

    ''' <summary>
    ''' Date and time as UTC
    ''' </summary>
    Property [Date] As Date

    ''' <summary>
    ''' Date and time as UTC
    ''' </summary>
    Property DeliveryDate As Date

    ''' <summary>
    ''' LineAmountType are Exclusive, Inclusive or NoTax
    ''' </summary>
    Property LineAmountTypes As XeroLineAmountType

    ''' <summary>
    ''' Unique alphanumeric reference to the purchase order.  Max length 255
    ''' </summary>
    Property PurchaseOrderNumber As String

    ''' <summary>
    ''' Additional reference number.  Max length 128
    ''' </summary>
    Property Reference As String

    ''' <summary>
    ''' Unique alphanumeric reference to brand theme.  Max length 128
    ''' </summary>
    Property BrandingThemeID As String

    ''' <summary>
    ''' 3 letter ISO 4217 code (see http://en.wikipedia.org/wiki/ISO_4217 for valid codes)
    ''' </summary>
    ''' <remarks>Required</remarks>
    Property CurrencyCode As String

    ''' <summary>
    ''' Rate of exchanget this purchase order to the base currency. Must be passed in if currency is not set up as a multi-currency currency code
    ''' </summary>
    ''' <remarks>Zero decimal places, 10,000 maximum</remarks>
    Property CurrencyRate As String

    Property Status As XeroPurchaseOrderStatusCode

    ''' <summary>
    ''' Boolean representing whether this purchase order has been sent to a contact. 
    ''' </summary>
    Property SentToContact As Boolean

    ''' <summary>
    ''' Address to where items should be delivered.  Max length 255.
    ''' </summary>
    Property DeliveryAddress As String

    ''' <summary>
    ''' Name of person that items should be delivered to.  Max length 255.
    ''' </summary>
    Property AttentionTo As String

    ''' <summary>
    ''' Contact telephone number.  Max length 50.
    ''' </summary>
    Property Telephone As String

    ''' <summary>
    ''' Delivery instructions.  Max length 1000.
    ''' </summary>
    Property DeliveryInstructions As String

    ''' <summary>
    ''' Date and time as UTC
    ''' </summary>
    Property ExpectedArrivalDate As Date

    ''' <summary>
    ''' Unique ID for the PurchaseOrder
    ''' </summary>
    Property PurchaseOrderID As String

    ''' <summary>
    ''' Total of purchase order item excluding tax.  Only returned if set.
    ''' </summary>
    Property SubTotal As String

    ''' <summary>
    ''' Total tax on purchase order item.  Only returned if set.
    ''' </summary>
    Property TotalTax As String

    ''' <summary>
    ''' Total of purchase order item including tax.  Only returned if set.
    ''' </summary>
    Property Total As String

    ''' <summary>
    ''' Total of discount on purchase order.  Only returned if set.
    ''' </summary>
    Property TotalDiscount As String

    ''' <summary>
    ''' Boolean to show if attachments have been added.
    ''' </summary>
    Property HasAttachments As Boolean

    ''' <summary>
    ''' UTC date and time string
    ''' </summary>
    Property UpdatedDateUTC As String


    ''' <summary>
    ''' False for orders read from XML and True for orders created from a contact.
    ''' </summary>
    Friend Property IsNew As Boolean = True

    ''' <summary>
    ''' Create a purchase order object from XML data.
    ''' </summary>
    ''' <param name="xml">The xml data</param>
    Sub New(xml As XmlNode)

        ' The source node is kept so another instance can copy line items from it through
        ' LoadLineItems.
        purchaseOrderXml = xml
        IsNew = False

        'Create a new XeroContact object containing the contact associated with this purchase order
        Contact = New XeroContact(GetContactXml(xml))

        ' Loads the node's own LineItems/LineItem children.
        LoadLineItems(xml)

        ' Missing dates default to Date.MinValue, which AddDate then omits from ToXml. Missing
        ' enums default to 0.
        [Date] = xml.GetDate("Date", Date.MinValue)
        DeliveryDate = xml.GetDate("DeliveryDate", Date.MinValue)
        LineAmountTypes = xml.GetIntEnum("LineAmountTypes", GetType(XeroLineAmountType), 0)
        PurchaseOrderNumber = xml.GetText("PurchaseOrderNumber", "")
        Reference = xml.GetText("Reference", "")
        BrandingThemeID = xml.GetText("BrandingThemeID", "")
        CurrencyCode = xml.GetText("CurrencyCode", "")
        CurrencyRate = xml.GetText("CurrencyRate", "")
        Status = xml.GetIntEnum("Status", GetType(XeroPurchaseOrderStatusCode), 0)
        SentToContact = xml.GetBool("SentToContact", False)
        DeliveryAddress = xml.GetText("DeliveryAddress", "")
        AttentionTo = xml.GetText("AttentionTo", "")
        Telephone = xml.GetText("Telephone", "")
        DeliveryInstructions = xml.GetText("DeliveryInstructions", "")
        ExpectedArrivalDate = xml.GetDate("ExpectedArrivalDate", Date.MinValue)
        PurchaseOrderID = xml.GetText("PurchaseOrderID", "")
        SubTotal = xml.GetText("SubTotal", "")
        TotalTax = xml.GetText("TotalTax", "")
        Total = xml.GetText("Total", "")
        TotalDiscount = xml.GetText("TotalDiscount", "")
        HasAttachments = xml.GetBool("HasAttachments", False)
        UpdatedDateUTC = xml.GetText("UpdatedDateUTC", "")

    End Sub

    ''' <summary>
    ''' Only ContactID and Name are copied into a new XeroContact, so the order does not share the
    ''' caller's contact object.
    ''' </summary>
    Sub New(contact As XeroContact)

        _Contact = New XeroContact()
        _Contact.ContactID = contact.ContactID
        _Contact.Name = contact.Name
        IsNew = True
        _Date = Date.Now
        _Status = XeroPurchaseOrderStatusCode.DRAFT

    End Sub

    ''' <summary>
    ''' Find the <c>Contact</c> element within the supplied purchase order XML.
    ''' </summary>
    ''' <param name="xn">The purchase order node.</param>
    ''' <returns>The contact element.</returns>
    Private Function GetContactXml(xn As XmlNode) As XmlNode
        ' For an element, the search covers only its descendants. For other node types, //Contact
        ' searches the whole document. Both take the first match and return Nothing when there is
        ' none.
        Dim elem As XmlElement = TryCast(xn, XmlElement)
        If elem Is Nothing Then
            Return xn.SelectSingleNode("//Contact")
        Else
            Return elem.GetElementsByTagName("Contact")(0)
        End If
    End Function

    Private Function TryParseEnum(data As String, enumType As Type, Optional [default] As Integer = 0) As Object

        Try
            Return [Enum].Parse(enumType, data)
        Catch ex As Exception
            Return 0
        End Try

    End Function


    ''' <summary>
    ''' When using XeroApi.GetpurchaseOrder(id) the result is a DETAIL representation of the purchase order 
    ''' including line items. This method loads the data into the object from the supplied detailed object.
    ''' </summary>
    ''' <param name="detailedPO">The detailed (api result) representation of a purchase order. </param>
    ''' <param name="append">Optional, [false] will clear any existing line items before loading the data. [true] Will append the data on to whatever is already loaded.</param>
    Public Sub LoadLineItems(detailedPO As XeroPurchaseOrder, Optional append As Boolean = False)

        Try

            ' Two orders with empty IDs both pass this check.
            If PurchaseOrderID <> detailedPO.PurchaseOrderID Then
                Throw New Exception("Purchase Order ID does not match")
            End If

            ' Clearing happens after the ID check, so a mismatch leaves the lines as they were.
            If append = False Then LineItems.Clear()
            LoadLineItems(detailedPO.purchaseOrderXml)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Reads only direct LineItems children of the given node.
    ''' </summary>
    Private Sub LoadLineItems(xnPO As XmlNode)

        For Each xn As XmlNode In xnPO.SelectNodes("LineItems/LineItem")

            LineItems.Add(New XeroPurchaseOrderLine(xn))

        Next

    End Sub

    ''' <summary>
    ''' BrandingThemeID, CurrencyCode and PurchaseOrderID are left out when empty. CurrencyRate,
    ''' SentToContact and the totals are never written.
    ''' </summary>
    Function ToXml() As String

        Dim doc As New XmlIndexer

        AddDate(doc, "Date", [Date])
        AddDate(doc, "DeliveryDate", DeliveryDate)
        ' Enums are written by name, for example DRAFT.
        doc.Item("LineAmountTypes", "") = LineAmountTypes.ToString()
        doc.Item("PurchaseOrderNumber", "") = PurchaseOrderNumber
        doc.Item("Reference", "") = Reference
        If Not String.IsNullOrEmpty(BrandingThemeID) Then doc("BrandingThemeID", "") = BrandingThemeID
        If Not String.IsNullOrEmpty(CurrencyCode) Then doc("CurrencyCode", "") = CurrencyCode

        doc.Item("Status", "") = Status.ToString

        doc.Item("DeliveryAddress", "") = DeliveryAddress
        doc.Item("AttentionTo", "") = AttentionTo
        doc.Item("Telephone", "") = Telephone
        doc.Item("DeliveryInstructions", "") = DeliveryInstructions
        AddDate(doc, "ExpectedArrivalDate", ExpectedArrivalDate)
        If Not String.IsNullOrEmpty(PurchaseOrderID) Then doc.Item("PurchaseOrderID", "") = PurchaseOrderID

        Dim xml As String = "<PurchaseOrder>" & doc.ToXml("", False)
        ' Only ContactID is requested from the contact's XML.
        xml &= _Contact.ToXml(New String() {"ContactID"})

        ' The LineItems element is always written, and is empty when there are no lines.
        xml &= "<LineItems>"

        For Each li In LineItems
            xml &= li.ToXml()
        Next

        xml &= "</LineItems>"
        xml &= "</PurchaseOrder>"

        Return xml

    End Function

    ''' <summary>
    ''' Year 1 (Date.MinValue) means unset, so the element is skipped. The time part is dropped.
    ''' </summary>
    Private Sub AddDate(doc As XmlIndexer, itemName As String, value As Date)
        If value.Year = 1 Then Return
        doc.Item(itemName, "") = value.ToString("yyyy-MM-dd")
    End Sub

    ''' <summary>
    ''' Returns Nothing for orders created from a contact.
    ''' </summary>
    Friend Function Debug_poXml() As XmlNode
        Return purchaseOrderXml
    End Function

End Class
