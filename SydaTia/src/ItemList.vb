Imports System.Xml

Public Class ItemList
    Inherits List(Of XeroItem)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Appends the items of a Response/Items document without clearing the list.
    ''' </summary>
    Public Sub LoadXml(xml As XmlDocument)
        For Each xn As XmlNode In xml.SelectNodes("Response/Items/Item")
            Add(New XeroItem(xn))
        Next
    End Sub
End Class
