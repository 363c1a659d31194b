Imports System.Xml

''' <summary>
''' Allocates part of a prepayment (or credit note) to an invoice.
''' </summary>
Public Class AllocatePmnt
    Public Property InvoiceID As String
    Public Property Amount As String
    Public Property [Date] As Date = DateTime.Now

    ''' <summary>
    ''' The Allocations document. It must start with "&lt;Allocations&gt;", which is how Write
    ''' sends it as PUT.
    ''' </summary>
    Public Function PrePayment() As String
        Dim xml As New XmlDocument
        With xml.AddNewChild("Allocations").AddNewChild("Allocation")
            .AddNewChild("Invoice").SetText("InvoiceID", InvoiceID, True)
            .SetText("Amount", Amount, True)
            .SetText("Date", Me.Date.ToString("yyyy-MM-dd"), True)
        End With
        Return xml.OuterXml
    End Function
End Class
