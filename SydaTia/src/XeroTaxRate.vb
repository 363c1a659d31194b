' Builds a tax rate from one XML element, copying text fields as strings and parsing the flag
' elements as Booleans. Each TaxComponents/TaxComponent child becomes a nested TaxComponent, whose
' rate stays a string until GetRate parses it.
Imports System.Xml

Public Class XeroTaxRate
    'https://developer.xero.com/documentation/api/taxrates

    Public Property Name As String
    Public Property TaxType As String
    Public Property Status As String

    Public Property CanApplyToAssets As Boolean
    Public Property CanApplyToEquity As Boolean
    Public Property CanApplyToExpenses As Boolean
    Public Property CanApplyToLiabilities As Boolean
    Public Property CanApplyToRevenue As Boolean
    Public Property DisplayTaxRate As String
    Public Property EffectiveTaxRate As String
    Public Property TaxComponents As New List(Of TaxComponent)

    Public Sub New(xnTaxRate As XmlNode)
        With xnTaxRate
            _Name = .GetText("Name")
            _TaxType = .GetText("TaxType")
            Status = .GetText("Status")
            ' Boolean.TryParse writes False into the field when the element is missing or is not
            ' "true" or "false" in any letter case, so an absent flag reads as False.
            Boolean.TryParse(.GetText("CanApplyToAssets"), _CanApplyToAssets)
            Boolean.TryParse(.GetText("CanApplyToEquity"), _CanApplyToEquity)
            Boolean.TryParse(.GetText("CanApplyToExpenses"), _CanApplyToExpenses)
            Boolean.TryParse(.GetText("CanApplyToLiabilities"), _CanApplyToLiabilities)
            Boolean.TryParse(.GetText("CanApplyToRevenue"), _CanApplyToRevenue)
            _DisplayTaxRate = .GetText("DisplayTaxRate")
            ' EffectiveTaxRate is filled from the EffectiveRate element.
            _EffectiveTaxRate = .GetText("EffectiveRate")
            For Each xn As XmlNode In .SelectNodes("TaxComponents/TaxComponent")
                TaxComponents.Add(New TaxComponent() With {
                .Name = xn.GetText("Name"), .Rate = xn.GetText("Rate"),
                 .IsCompound = xn.GetText("IsCompound")})
            Next
        End With
    End Sub

    Public Class TaxComponent
        Public Property Name As String
        Public Property Rate As String
        Public Property IsCompound As Boolean
        Public Function GetRate() As Decimal
            ' The invariant culture fixes the decimal separator as ".", so "12.5000" gives 12.5
            ' regardless of the machine's culture, while a blank or non-numeric Rate throws.
            Return Decimal.Parse(Rate, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Class
