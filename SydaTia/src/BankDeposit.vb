Imports System.Xml

''' <summary>
''' A one-line bank transaction: money received into (or spent from) a bank account.
''' </summary>
Public Class BankDeposit
    Public Property ContactID As String
    ''' <summary>
    ''' The Code of the bank account the money goes through.
    ''' </summary>
    Public Property BankAccountCode As String
    Public Property [Date] As Date = DateTime.Now
    Public Property Reference As String
    Public Property LineAmountTypes As XeroLineAmountType = XeroLineAmountType.NoTax
    Public Property Description As String
    Public Property Amount As String
    ''' <summary>
    ''' The account the line is coded to.
    ''' </summary>
    Public Property AccountCode As String

    ''' <summary>
    ''' The BankTransactions document that AddBankDeposit posts, with iType as the transaction
    ''' Type (RECEIVE, RECEIVE-PREPAYMENT, SPEND-PREPAYMENT...).
    ''' </summary>
    Public Function CreateXml(iType As String) As String
        Dim xml As New XmlDocument
        With xml.AddNewChild("BankTransactions").AddNewChild("BankTransaction")
            .SetText("Type", iType, True)
            .AddNewChild("Contact").SetText("ContactID", ContactID, True)
            .AddNewChild("BankAccount").SetText("Code", BankAccountCode, True)
            .SetText("Date", Me.Date.ToString("yyyy-MM-dd"), True)
            .SetText("Reference", Reference, False)
            .SetText("LineAmountTypes", LineAmountTypes.ToString, True)
            With .AddNewChild("LineItems").AddNewChild("LineItem")
                .SetText("Description", Description, True)
                .SetText("Quantity", "1", True)
                .SetText("UnitAmount", Amount, True)
                .SetText("AccountCode", AccountCode, True)
            End With
        End With
        Return xml.OuterXml
    End Function
End Class
