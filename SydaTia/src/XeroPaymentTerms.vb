Imports System.Xml

''' <summary>
''' The PaymentTerms of a contact or organisation: when bills and sales invoices fall due.
''' </summary>
Public Class XeroPaymentTerms
    Public Property Bills As New PaymentTerm
    Public Property Sales As New PaymentTerm

    Public Sub New(xnTerms As XmlNode)
        Bills = New PaymentTerm(xnTerms("Bills"))
        Sales = New PaymentTerm(xnTerms("Sales"))
    End Sub

    Public Class PaymentTerm
        Public Property Day As String
        ''' <summary>
        ''' DAYSAFTERBILLDATE, DAYSAFTERBILLMONTH, OFCURRENTMONTH or OFFOLLOWINGMONTH.
        ''' </summary>
        Public Property Type As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A missing Bills or Sales element gives blank strings.
        ''' </summary>
        Public Sub New(xnTerm As XmlNode)
            Day = xnTerm.GetText("Day")
            Type = xnTerm.GetText("Type")
        End Sub
    End Class
End Class
