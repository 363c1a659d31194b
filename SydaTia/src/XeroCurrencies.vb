Imports System.Xml

''' <summary>
''' The organisation's currencies: Code to Description, in the order Xero sent them.
''' </summary>
Public Class XeroCurrencies
    Inherits Dictionary(Of String, String)

    Public Sub New()
    End Sub

    Public Sub New(xml As XmlDocument)
        For Each xn As XmlNode In xml.SelectNodes("Response/Currencies/Currency")
            Me(xn.GetText("Code")) = xn.GetText("Description")
        Next
    End Sub
End Class
