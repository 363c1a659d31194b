''' <summary>
''' Enumerates account classes and account types; XeroAccountType numbers its members 1 to 16, so
''' its default value 0 matches no member.
''' </summary>
Public Enum XeroAccountClassType
    ASSET
    EQUITY
    EXPENSE
    LIABILITY
    REVENUE
End Enum


Public Enum XeroAccountType
    BANK = 1
    CURRENT = 2
    CURRLIAB = 3
    DEPRECIATN = 4
    DIRECTCOSTS = 5
    EQUITY = 6
    EXPENSE = 7
    FIXED = 8
    LIABILITY = 9
    NONCURRENT = 10
    OTHERINCOME = 11
    OVERHEADS = 12
    PREPAYMENT = 13
    REVENUE = 14
    SALES = 15
    TERMLIAB = 16
End Enum
