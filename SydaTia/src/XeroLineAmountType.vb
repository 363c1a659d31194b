''' <summary>
''' Says whether line amounts are tax-exclusive, tax-inclusive or carry no tax; Exclusive is 0, the
''' enum default.
''' </summary>
Public Enum XeroLineAmountType
    Exclusive
    Inclusive
    NoTax
End Enum
