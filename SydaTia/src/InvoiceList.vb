' Wraps a Xero response document as a list of invoices: LoadXml keeps the document and adds one
' XeroInvoice per Response/Invoices/Invoice node, rethrowing any failure with the original
' exception inside.
Imports System.Xml

Public Class InvoiceList
    Inherits List(Of XeroInvoice)

    Private invoices As XmlDocument

    Public Sub New()

    End Sub

    Public Sub New(ByVal xml As XmlDocument)
        LoadXml(xml)
    End Sub

    Public Sub LoadXml(ByVal xml As XmlDocument)
        invoices = xml

        Try
            For Each xnInvoice As XmlNode In xml.SelectNodes("Response/Invoices/Invoice")
                Me.Add(New XeroInvoice(xnInvoice))
            Next
        Catch ex As Exception
            Throw New Exception("Error occured while loading Invoices", ex)
        End Try

    End Sub

End Class
