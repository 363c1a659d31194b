' Parses an organisation record from XML into string, flag, list and payment-terms properties. The
' constructor accepts either the Organisation element itself or any node from which an
' Organisations/Organisation element can be found, reads each field by element name with an
' empty-string default, then builds address and phone objects from their child lists. Any failure
' while parsing is rethrown as one exception with the original as its inner exception.
Imports System.Xml

Public Class XeroOrganisation
    Property APIKey As String
    Property Name As String
    Property LegalName As String
    ''' <summary>
    ''' Stored as the text "True" or "False" because the constructor assigns a Boolean from IIf to
    ''' this String property.
    ''' </summary>
    Property PaysTax As String 'bool
    Property Version As String

    Property BaseCurrency As String
    Property CountryCode As String
    Property IsDemoCompany As Boolean 'bool
    Property OrganisationStatus As String
    Property RegistrationNumber As String
    Property TaxNumber As String 'ABN Tax ID
    Property FinancialYearEndDay As String
    Property FinancialYearEndMonth As String
    Property SalesTaxBasis As String 'Enum
    Property SalesTaxPeriod As String 'Enum
    Property DefaultSalesTax As String
    Property DefaultPurchasesTax As String
    Property PeriodLockDate As String
    Property EndOfYearLockDate As String

    Property CreatedDateUTC As String
    Property OrganisationEntityType As String
    Property Timezone As String
    Property ShortCode As String
    Property LineOfBusiness As String
    Property Addresses As List(Of XeroContactAddress)
    Property Phones As List(Of XeroContactPhone)
    Property ExternalLinks As String
    Property PaymentTerms As XeroPaymentTerms
    ''' <summary>
    ''' Only the lists are created here, so every other property stays Nothing until set.
    ''' </summary>
    Sub New()
        MyBase.New
        Addresses = New List(Of XeroContactAddress)
        Phones = New List(Of XeroContactPhone)

    End Sub

    Public Sub New(xnOrg As XmlNode)
        MyBase.New
        Addresses = New List(Of XeroContactAddress)
        Phones = New List(Of XeroContactPhone)
        Try
            ' The leading // searches the whole document, so the first Organisations/Organisation
            ' element is taken; if none exists SelectSingleNode returns Nothing and parsing ends
            ' in the Catch.
            If xnOrg.Name <> "Organisation" Then xnOrg = xnOrg.SelectSingleNode("//Organisations/Organisation")

            _APIKey = xnOrg.GetText("APIKey", "")
            _Name = xnOrg.GetText("Name", "")
            _LegalName = xnOrg.GetText("LegalName", "")
            ' Matching is case-insensitive, so "TRUE" counts; empty or any other text gives False.
            _PaysTax = IIf(xnOrg.GetText("PaysTax", "").ToLower = "true", True, False)
            _Version = xnOrg.GetText("Version", "")
            _BaseCurrency = xnOrg.GetText("BaseCurrency", "")
            _CountryCode = xnOrg.GetText("CountryCode", "")
            _IsDemoCompany = IIf(xnOrg.GetText("IsDemoCompany", "").ToLower = "true", True, False)
            _OrganisationStatus = xnOrg.GetText("OrganisationStatus", "")
            _RegistrationNumber = xnOrg.GetText("RegistrationNumber", "")
            _TaxNumber = xnOrg.GetText("TaxNumber", "")
            _FinancialYearEndDay = xnOrg.GetText("FinancialYearEndDay", "")
            _FinancialYearEndMonth = xnOrg.GetText("FinancialYearEndMonth", "")
            _SalesTaxBasis = xnOrg.GetText("SalesTaxBasis", "")
            _SalesTaxPeriod = xnOrg.GetText("SalesTaxPeriod", "")
            _PeriodLockDate = xnOrg.GetText("PeriodLockDate", "")
            _EndOfYearLockDate = xnOrg.GetText("EndOfYearLockDate", "")
            _CreatedDateUTC = xnOrg.GetText("CreatedDateUTC", "")
            _OrganisationEntityType = xnOrg.GetText("OrganisationEntityType", "")
            _Timezone = xnOrg.GetText("Timezone", "")
            _ShortCode = xnOrg.GetText("ShortCode", "")
            _LineOfBusiness = xnOrg.GetText("LineOfBusiness", "")
            _ExternalLinks = xnOrg.GetText("ExternalLinks", "")
            ' Paths are relative to the Organisation node, so only its own Addresses/Address
            ' children are read, in document order.
            For Each xn As XmlNode In xnOrg.SelectNodes("Addresses/Address")
                _Addresses.Add(New XeroContactAddress(xn))
            Next
            For Each xn As XmlNode In xnOrg.SelectNodes("Phones/Phone")
                _Phones.Add(New XeroContactPhone(xn))
            Next

            ' PaymentTerms stays Nothing when the element is absent, so callers must check before
            ' use.
            Dim xtermNode As XmlNode = xnOrg.Item("PaymentTerms")
            If xtermNode IsNot Nothing Then
                PaymentTerms = New XeroPaymentTerms(xtermNode)
            End If
        Catch ex As Exception
            Throw New Exception("Error parsing Organisation data", ex)
        End Try
    End Sub

End Class
