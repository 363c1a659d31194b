' Models a Xero contact with its addresses, phone numbers and contact groups, reading them from an
' XML node and writing them back as XML text for posting. The contact constructor fills its own
' fields and passes each Addresses/Address, Phones/Phone and ContactGroups/ContactGroup node to
' the matching class's constructor, which reads its own values. ToXml works the other way: each
' address and phone renders its own element, and the contact wraps them together with its scalar
' fields. Lookup properties return the first address or phone of a given type, and display
' properties join names, address lines or phone parts into text.
Imports System.Xml

''' <summary>
''' Base class to wrap the functionality of a minimal Xero contact. 
''' </summary>
Public Class XeroContact
    Public Property ContactID As String
    Public Property ContactStatus As String
    Public Property AccountNumber As String
    Public Property Name As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property EmailAddress As String
    Public Property BankAccountDetails As String
    Public Property TaxNumber As String
    Public Property AccountsReceivableTaxType As String
    Public Property AccountsPayableTaxType As String


    Public Property Addresses As New List(Of XeroContactAddress)

    ''' <summary>
    ''' Trimming drops the separator when one part is empty. For example, FirstName "Ann" with an
    ''' empty LastName gives "Ann" rather than "Ann ", and with neither name set the result is an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property ContactPerson() As String
        Get
            Return (FirstName + " " + LastName).Trim
        End Get
    End Property


    ''' <summary>
    ''' As the default property, this lets callers write contact(XeroAddressType.STREET). It returns
    ''' the first address of that type in list order, or Nothing when none matches, so a later
    ''' address of the same type is never returned.
    ''' </summary>
    Default Public ReadOnly Property Address(ByVal type As XeroContactAddress.XeroAddressType) As XeroContactAddress
        Get
            For Each addr As XeroContactAddress In Addresses
                If addr.AddressType = type Then Return addr
            Next
            Return Nothing
        End Get
    End Property

    Public Property Phones As New List(Of XeroContactPhone)
    Public Property SkypeUserName As String
    Public Property Website As String
    Public Property ContactGroups As New List(Of XeroContactGroup)
    Public Property IsSupplier As Boolean
    Public Property IsCustomer As Boolean
    Public Property DefaultCurrency As String

    Public Property BrandingTheme As XeroBrandingTheme
    Public Property BatchPayments As String
    Public Property Discount As String
    Public Property PaymentTerms As XeroPaymentTerms
    Public Property UpdatedDateUTC As String
    Public Property AROutstanding As String
    Public Property AROverdue As String
    Public Property APOutstanding As String
    Public Property APOverdue As String

    ''' <summary>
    ''' Uses the same first-match lookup as the address indexer, over Phones, and returns Nothing
    ''' when no phone has the type.
    ''' </summary>
    Public ReadOnly Property Phone(type As XeroContactPhone.XeroPhoneType) As XeroContactPhone
        Get
            For Each ph As XeroContactPhone In Phones
                If ph.PhoneType = type Then Return ph
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Joins the names of groups whose Status is ACTIVE in any letter case, in list order,
    ''' separated by a comma and space. For example, groups A (ACTIVE), B (DELETED) and C (active)
    ''' give "A, C"; with no active group the result is an empty string.
    ''' </summary>
    Public ReadOnly Property ContactGroupsDisplay() As String
        Get
            Dim result As String = String.Empty
            For Each grp As XeroContactGroup In ContactGroups
                If grp.Status.ToUpper = "ACTIVE" Then
                    If result.Length > 0 Then result += ", "
                    result += grp.Name
                End If
            Next
            Return result
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a new XeroContact from an XML segment.
    ''' </summary>
    ''' <param name="xnContact"></param>
    ''' <remarks>
    ''' Note that we should probably raise an exception in the constructor
    ''' if the XML provided is not a valid Xero contact.
    '''</remarks>
    Public Sub New(ByVal xnContact As XmlNode)

        ' A node named neither Contact nor DataContractBase is treated as a wrapper. Because the
        ' path starts with //, the search begins at the document root, so the first
        ' Contacts/Contact anywhere in that document is read, not necessarily one under the given
        ' node.
        If xnContact.Name <> "Contact" AndAlso xnContact.Name <> "DataContractBase" Then
            xnContact = xnContact.SelectSingleNode("//Contacts/Contact")
        End If
        ' Assigns the auto-property backing fields directly, which stores the same values the
        ' properties return.
        With Me
            ._ContactID = xnContact.GetText("ContactID")
            ._ContactStatus = xnContact.GetText("ContactStatus")
            ._Name = xnContact.GetText("Name")
            ._FirstName = xnContact.GetText("FirstName")
            ._LastName = xnContact.GetText("LastName")
            ._EmailAddress = xnContact.GetText("EmailAddress")
            ._BankAccountDetails = xnContact.GetText("BankAccountDetails")
            ._TaxNumber = xnContact.GetText("TaxNumber")
            ._AccountsReceivableTaxType = xnContact.GetText("AccountsReceivableTaxType")
            ._AccountsPayableTaxType = xnContact.GetText("AccountsPayableTaxType")
            ._UpdatedDateUTC = xnContact.GetText("UpdatedDateUTC")
            ' Only text equal to "true" ignoring case sets the flag, such as "True" or "TRUE"; any
            ' other text leaves it False.
            ._IsSupplier = IIf(xnContact.GetText("IsSupplier").ToLower = "true", True, False)
            ._IsCustomer = IIf(xnContact.GetText("IsCustomer").ToLower = "true", True, False)
            ._DefaultCurrency = xnContact.GetText("DefaultCurrency")
            ._SkypeUserName = xnContact.GetText("SkypeUserName")
            ._Website = xnContact.GetText("Website")
            ._BatchPayments = xnContact.GetText("BatchPayments")
            ._Discount = xnContact.GetText("Discount")
            ._SkypeUserName = xnContact.GetText("SkypeUserName")
            ' The XmlNode indexer returns the first child element with that name, or Nothing. So
            ' the four balance strings stay Nothing when Balances, or its AccountsReceivable or
            ' AccountsPayable child, is absent.
            Dim balances As XmlElement = xnContact("Balances")
            If Not balances Is Nothing Then
                If Not balances("AccountsReceivable") Is Nothing Then
                    AROutstanding = balances("AccountsReceivable").GetText("Outstanding")
                    AROverdue = balances("AccountsReceivable").GetText("Overdue")
                End If
                If Not balances("AccountsPayable") Is Nothing Then
                    APOutstanding = balances("AccountsPayable").GetText("Outstanding")
                    APOverdue = balances("AccountsPayable").GetText("Overdue")
                End If
            End If


            ' Addresses
            Dim xnAddress As XmlNode
            ' These paths are relative, so only entries under this contact's own Addresses, Phones
            ' and ContactGroups elements are collected, in document order. Each child class parses
            ' its own node.
            For Each xnAddress In xnContact.SelectNodes("Addresses/Address")
                ._Addresses.Add(New XeroContactAddress(xnAddress))
            Next

            Dim xnPhone As XmlNode
            For Each xnPhone In xnContact.SelectNodes("Phones/Phone")
                ._Phones.Add(New XeroContactPhone(xnPhone))
            Next

            For Each xnGroup As XmlNode In xnContact.SelectNodes("ContactGroups/ContactGroup")
                Me._ContactGroups.Add(New XeroContactGroup(xnGroup))
            Next

            ' Payment terms and branding theme stay Nothing when their element is absent.
            Dim xnPaymentTerms As XmlElement = xnContact("PaymentTerms")
            If Not xnPaymentTerms Is Nothing Then
                Me.PaymentTerms = New XeroPaymentTerms(xnPaymentTerms)
            End If

            Dim xnBrandingTheme As XmlElement = xnContact("BrandingTheme")
            If Not xnBrandingTheme Is Nothing Then
                Me.BrandingTheme = New XeroBrandingTheme(xnBrandingTheme)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns the XML string for posting to the Xero API.
    ''' </summary>
    ''' <remarks></remarks>
    Function ToXml() As String
        ' Only these scalar fields, plus addresses and phones, are written. Status, the supplier
        ' and customer flags, balances, groups, payment terms and branding theme are read by the
        ' constructor but not written here.
        Dim x As New XmlIndexer()
        x("ContactID", Nothing) = Me._ContactID
        x("Name", Nothing) = Me._Name
        x("FirstName", Nothing) = Me._FirstName
        x("LastName", Nothing) = Me._LastName
        x("EmailAddress", Nothing) = Me._EmailAddress
        x("BankAccountDetails", Nothing) = Me._BankAccountDetails
        x("TaxNumber", Nothing) = Me._TaxNumber
        x("AccountsReceivableTaxType", Nothing) = Me._AccountsReceivableTaxType
        x("AccountsPayableTaxType", Nothing) = Me._AccountsPayableTaxType
        x("DefaultCurrency", Nothing) = Me._DefaultCurrency
        x("SkypeUserName", Nothing) = Me._SkypeUserName

        Dim addresses As String = String.Empty
        ' An empty list writes no wrapper at all rather than an empty Addresses element; phones
        ' below follow the same rule.
        If Me._Addresses.Count > 0 Then
            addresses = "<Addresses>"
            For Each addr In _Addresses
                addresses += addr.ToXML
            Next
            addresses += "</Addresses>"
        End If

        Dim phones As String = String.Empty
        If Me.Phones.Count > 0 Then
            phones = "<Phones>"
            For Each elm In _Phones
                phones += elm.ToXML
            Next
            phones += "</Phones>"
        End If

        ' The output order is scalar fields, then Addresses, then Phones, all inside one Contact
        ' element.
        Dim myXml As String = _
            "<Contact>" _
            + x.ToXml() _
            + addresses _
            + phones _
            + "</Contact>"

        Return myXml

    End Function

    ''' <summary>
    ''' Converts the XeroContact to XML with only the nominated properties for posting to the Xero API.
    ''' </summary>
    ''' <remarks>This function is useful if you're needing to post a partial data set or as an extra compatibility layer to overcome undocumented API behaviours</remarks>
    Function ToXml(ParamArray propertyNames() As String) As String
        ' Renders the full contact first, then copies each requested value by name into a new
        ' indexer. The result therefore holds only the names passed in, wrapped in a Contact
        ' element.
        Dim fullxml As New XmlIndexer(Me.ToXml(), 1)
        Dim x As New XmlIndexer()
        For Each s In propertyNames
            x(s) = fullxml(s)
        Next

        Dim myXml As String = "<Contact>" + x.ToXml() + "</Contact>"

        Return myXml
    End Function

    ''' <summary>
    ''' The contact shows as its Name wherever it is converted to text, such as in string
    ''' concatenation or a display list.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class


''' <summary>
''' Encapsulates a Xero contact address.
''' </summary>
Public Class XeroContactAddress

    ''' <summary>
    ''' The constructor falls back to OTHER for a type it cannot parse, and ToXML writes the member
    ''' name back, for example STREET.
    ''' </summary>
    Public Enum XeroAddressType
        POBOX
        STREET
        DELIVERY
        OTHER
    End Enum

    Public Property AddressType As XeroAddressType
    Public Property AddressLine1 As String
    Public Property AddressLine2 As String
    Public Property AddressLine3 As String
    Public Property AddressLine4 As String
    Public Property City As String
    Public Property Region As String
    Public Property PostalCode As String
    Public Property Country As String

    Public ReadOnly Property AddressLines() As String
        Get
            Dim s As String = String.Empty
            Try
                s = AddressLine1
                If AddressLine2.Length > 0 Then s += Chr(13) & Chr(10) & AddressLine2
                If AddressLine3.Length > 0 Then s += Chr(13) & Chr(10) & AddressLine3
                If AddressLine4.Length > 0 Then s += Chr(13) & Chr(10) & AddressLine4
                Return s
            Catch ex As Exception
                Return s
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Appends City, Region and PostalCode to the address lines, each on its own CR LF line and
    ''' only when non-empty; Country is not included.
    ''' </summary>
    Public ReadOnly Property FullAddress() As String
        Get
            Dim s As String = AddressLines
            If City.Length > 0 Then s += Chr(13) & Chr(10) & City
            If Region.Length > 0 Then s += Chr(13) & Chr(10) & Region
            If PostalCode.Length > 0 Then s += Chr(13) & Chr(10) & PostalCode
            Return s
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal xml As XmlNode)
        ' Re-reads the node's own markup through XmlIndexer, so each value is looked up by element
        ' name within this address only.
        Dim x As New XmlIndexer(xml.OuterXml)
        Try
            ' Enum.Parse with ignoreCase True maps "street" or "Street" to STREET. When parsing
            ' throws, as it does for an unknown name, the type becomes OTHER.
            Me.AddressType = [Enum].Parse(GetType(XeroAddressType), x("AddressType"), True)
        Catch
            Me.AddressType = XeroAddressType.OTHER
        End Try
        Me.AddressLine1 = x("AddressLine1")
        Me.AddressLine2 = x("AddressLine2")
        Me.AddressLine3 = x("AddressLine3")
        Me.AddressLine4 = x("AddressLine4")
        Me.City = x("City")
        Me.Region = x("Region")
        Me.PostalCode = x("PostalCode")
        Me.Country = x("Country")
    End Sub

    ''' <summary>
    ''' Returns the XML string for posting to the Xero API
    ''' </summary>
    ''' <remarks></remarks>
    Function ToXML() As String
        Dim x As New XmlIndexer()
        x("AddressType", Nothing) = Me.AddressType.ToString()
        x("AddressLine1", Nothing) = Me.AddressLine1
        x("AddressLine2", Nothing) = Me.AddressLine2
        x("AddressLine3", Nothing) = Me.AddressLine3
        x("AddressLine4", Nothing) = Me.AddressLine4
        x("City", Nothing) = Me.City
        x("Region", Nothing) = Me.Region
        x("PostalCode", Nothing) = Me.PostalCode
        x("Country", Nothing) = Me.Country
        ' Rendered under the name Address, one for each entry inside the contact's Addresses
        ' element; the child order follows the assignments above.
        Return x.ToXml("Address", True)
    End Function

End Class

''' <summary>
''' Encapsulates a contact phone number.
''' </summary>
Public Class XeroContactPhone
    Public Enum XeroPhoneType
        [DEFAULT]
        [DDI]
        [MOBILE]
        [FAX]
        [OFFICE]
    End Enum
    Public Property PhoneType As XeroPhoneType
    Public Property PhoneNumber As String
    Public Property PhoneAreaCode As String
    Public Property PhoneCountryCode As String
    ''' <summary>
    ''' Replaces the four placeholders one after another. For example, the format "+[CountryCode]
    ''' [Number]" with country code 64 and number 5551234 gives "+64 5551234". String.Replace with
    ''' Nothing as the new value removes the placeholder, so unset parts simply vanish.
    ''' </summary>
    Public ReadOnly Property FormattedPhone(ByVal format As String) As String
        Get
            ' [Type] becomes the type's name, e.g. "MOBILE".
            Return format.Replace("[Type]", _PhoneType.ToString()).Replace("[Number]", _PhoneNumber).Replace("[AreaCode]", _PhoneAreaCode).Replace("[CountryCode]", _PhoneCountryCode)
        End Get
    End Property
    ''' <summary>
    ''' Builds "+country (area) number" and skips the country and area parts when they are empty.
    ''' For example, 64, 9 and 5551234 give "+64 (9) 5551234", while a missing country code leaves a
    ''' leading space: " (9) 5551234".
    ''' </summary>
    Public ReadOnly Property FormattedPhone() As String
        Get
            Dim s As String = String.Empty
            If Not String.IsNullOrEmpty(_PhoneCountryCode) Then
                s += "+" + _PhoneCountryCode
            End If
            If Not String.IsNullOrEmpty(_PhoneAreaCode) Then
                s += " (" + _PhoneAreaCode + ")"
            End If
            s += " " + _PhoneNumber
            Return s
        End Get
    End Property
    ''' <summary>
    ''' The format has no separators, so the parts run together; for example, 64, 9 and 5551234 give
    ''' "6495551234".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.FormattedPhone("[CountryCode][AreaCode][Number]")
    End Function
    Overloads Function ToString(ByVal format As String) As String
        Return Me.FormattedPhone(format)
    End Function

    Public Sub New()

    End Sub


    Public Sub New(ByVal xml As XmlNode)
        Dim x As New XmlIndexer(xml.OuterXml)
        Try
            ' Unlike the address type, this parse is case-sensitive, so only exact member names
            ' such as MOBILE match. Text like "mobile" throws, and the type falls back to DEFAULT.
            Me.PhoneType = [Enum].Parse(GetType(XeroPhoneType), x("PhoneType"))
        Catch
            Me.PhoneType = XeroPhoneType.[DEFAULT]
        End Try
        Me.PhoneNumber = x("PhoneNumber")
        Me.PhoneAreaCode = x("PhoneAreaCode")
        Me.PhoneCountryCode = x("PhoneCountryCode")
    End Sub


    ''' <summary>
    ''' Returns the XML for posting to the Xero API
    ''' </summary>
    ''' <remarks></remarks>
    Function ToXML() As String
        Dim x As New XmlIndexer()
        x("PhoneType", Nothing) = Me.PhoneType.ToString
        x("PhoneNumber", Nothing) = Me.PhoneNumber
        x("PhoneAreaCode", Nothing) = Me.PhoneAreaCode
        x("PhoneCountryCode", Nothing) = Me.PhoneCountryCode
        ' Rendered as a Phone element, one for each entry inside the Phones element the contact
        ' writes.
        Return x.ToXml("Phone", True)
    End Function
End Class


Public Class XeroContactGroup

    Public Property ContactGroupID As String
    Public Property Name As String
    Public Property Status As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each value comes straight from the child element of the same name. Status is the value that
    ''' ContactGroupsDisplay checks for ACTIVE.
    ''' </summary>
    Public Sub New(ByVal xnGroup As XmlNode)
        Me.ContactGroupID = xnGroup.GetText("ContactGroupID")
        Me.Name = xnGroup.GetText("Name")
        Me.Status = xnGroup.GetText("Status")
    End Sub

End Class
