Imports System.Xml

Public Class XeroBrandingTheme
    Public Property BrandingThemeID As String
    Public Property Name As String
    Public Property SortOrder As String
    Public Property CreatedDateUTC As String

    ''' <summary>
    ''' Each field is copied as the element's text; SortOrder and CreatedDateUTC stay strings and
    ''' are not parsed.
    ''' </summary>
    Public Sub New(xnTheme As XmlElement)
        With xnTheme
            BrandingThemeID = .GetText("BrandingThemeID")
            Name = .GetText("Name")
            SortOrder = .GetText("SortOrder")
            CreatedDateUTC = .GetText("CreatedDateUTC")
        End With
    End Sub
End Class

Public Class BrandingThemeList
    Inherits List(Of XeroBrandingTheme)

    Public Sub New()
    End Sub

    Public Sub New(xml As XmlDocument)
        ' Themes are added in document order; a document without this path leaves the list empty.
        For Each xn As XmlElement In xml.SelectNodes("Response/BrandingThemes/BrandingTheme")
            Add(New XeroBrandingTheme(xn))
        Next
    End Sub
End Class
