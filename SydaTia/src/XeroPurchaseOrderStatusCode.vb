''' <summary>
''' Purchase order statuses are numbered 0 to 3 in declared order, and DELETED is set to 5, so no
''' member has value 4.
''' </summary>
Public Enum XeroPurchaseOrderStatusCode
    DRAFT
    SUBMITTED
    AUTHORISED
    BILLED
    DELETED = 5
End Enum
