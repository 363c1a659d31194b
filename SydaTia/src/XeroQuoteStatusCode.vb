''' <summary>
''' Quote statuses are numbered 0 to 6 in declared order, so Draft is the default value.
''' </summary>
Public Enum XeroQuoteStatusCode
    Draft
    Deleted
    Sent
    Declined
    Accepted
    Invoiced
    NotSpecified
End Enum
