' Parses one tracking category element into its ID, name, status and a list of options, with one
' TrackingOption created per Options/Option child.
Imports System.Xml

Public Class XeroTrackingCategory
    Property TrackingCategoryID As String
    Property Name As String
    Property Status As String
    Property Options As New List(Of TrackingOption)

    Public Sub New()

    End Sub
    Public Sub New(xnCat As XmlNode)
        ' When given some other node, such as a whole response document, the "//" path searches
        ' the entire owner document and takes the first TrackingCategory under any
        ' TrackingCategories element.
        If xnCat.Name <> "TrackingCategory" Then
            xnCat = xnCat.SelectSingleNode("//TrackingCategories/TrackingCategory")
        End If

        With xnCat
            _TrackingCategoryID = .GetText("TrackingCategoryID")
            _Name = .GetText("Name")
            _Status = .GetText("Status")
            For Each xn As XmlNode In .SelectNodes("Options/Option")
                Options.Add(New TrackingOption(xn))
            Next
        End With
    End Sub

    Public Class TrackingOption
        Property TrackingOptionID As String
        Property Name As String

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Missing elements yield empty strings, because GetText defaults to "".
        ''' </summary>
        Public Sub New(xnOpt As XmlNode)
            With xnOpt
                TrackingOptionID = .GetText("TrackingOptionID")
                Name = .GetText("Name")
            End With
        End Sub
    End Class
End Class
