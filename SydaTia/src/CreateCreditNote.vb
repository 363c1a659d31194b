Imports System.Xml

Public Class CreateCreditNote
    Public Property ContactID As String
    Public Property [Date] As Date = DateTime.Now
    Public Property Reference As String
    Public Property LineAmountTypes As XeroLineAmountType = XeroLineAmountType.Exclusive
    ''' <summary>
    ''' The invoice that CreateAllocation allocates the credit to, and how much.
    ''' </summary>
    Public Property InvoiceID As String
    Public Property Amount As String

    ''' <summary>
    ''' The CreditNotes document that AddCreditNote posts. The first lCount rows of CredLines are
    ''' the lines, with the columns Description, Quantity, UnitAmount, AccountCode and TaxType.
    ''' </summary>
    Public Function CreateXml(CredType As String, CredLines(,) As String, lCount As Integer) As String
        Dim xml As New XmlDocument
        With xml.AddNewChild("CreditNotes").AddNewChild("CreditNote")
            .SetText("Type", CredType, True)
            .AddNewChild("Contact").SetText("ContactID", ContactID, True)
            .SetText("Date", Me.Date.ToString("yyyy-MM-dd"), True)
            .SetText("Reference", Reference, False)
            .SetText("LineAmountTypes", LineAmountTypes.ToString, True)
            Dim xnLines As XmlNode = .AddNewChild("LineItems")
            For i As Integer = 0 To lCount - 1
                With xnLines.AddNewChild("LineItem")
                    .SetText("Description", CredLines(i, 0), True)
                    .SetText("Quantity", CredLines(i, 1), True)
                    .SetText("UnitAmount", CredLines(i, 2), True)
                    .SetText("AccountCode", CredLines(i, 3), True)
                    .SetText("TaxType", CredLines(i, 4), False)
                End With
            Next
        End With
        Return xml.OuterXml
    End Function

    ''' <summary>
    ''' The Allocations document that AllocateCredit puts to the credit note.
    ''' </summary>
    Public Function CreateAllocation() As String
        Return New AllocatePmnt With {.InvoiceID = InvoiceID, .Amount = Amount, .Date = Me.Date}.PrePayment()
    End Function
End Class
