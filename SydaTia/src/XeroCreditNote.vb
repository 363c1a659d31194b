''' <summary>
''' Declares the credit note class with invoice type and status enums; statuses are numbered DRAFT
''' 0, SUBMITTED 1, AUTHORISED 2, PAID 3, VOIDED 4, DELETED 5.
''' </summary>
Public Class XeroCreditNote

End Class

Public Enum XeroInvoiceStatusCode
    DRAFT
    SUBMITTED
    DELETED = 5
    AUTHORISED = 2
    PAID
    VOIDED
End Enum

Public Enum XeroInvoiceType
    ACCPAY
    ACCREC
End Enum
