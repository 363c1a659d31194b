' Represents one purchase order line as text fields plus a list of tracking categories, filled
' from a line XML node and written back out as a LineItem fragment. Amounts stay as strings and
' are parsed only when HasAmount is read. Tracking categories can be edited by name through
' SetTrackingCategory before ToXml serialises them.
Imports System.Xml

Public Class XeroPurchaseOrderLine
    Property Description As String
    Public Property Quantity As String
    Public Property UnitAmount As String
    Public Property ItemCode As String
    Public Property AccountCode As String
    Public Property TaxType As String
    Public Property DiscountRate As String
    Property Tracking As List(Of TrackingCategory) = New List(Of TrackingCategory)
    ''' <summary>
    ''' A name and option pair; both start as empty strings rather than Nothing.
    ''' </summary>
    Public Class TrackingCategory
        Public Property Name As String = ""
        Public Property [Option] As String = ""
    End Class
    Public Property LineItemID As String

    Public Property TaxAmount As String
    Public Property LineAmount As String
    ''' <summary>
    ''' A positive LineAmount decides on its own; otherwise Quantity times UnitAmount must be
    ''' positive, so LineAmount "0" with Quantity "2" and UnitAmount "7.5" still gives 15 and True,
    ''' while unparseable or negative values give False.
    ''' </summary>
    Public ReadOnly Property HasAmount As Boolean
        Get
            If Not String.IsNullOrEmpty(LineAmount) Then
                Dim testAmount As Decimal
                If Decimal.TryParse(LineAmount, testAmount) Then
                    If testAmount > 0 Then Return True
                End If
            End If
            Dim qty As Decimal
            Dim unitAmt As Decimal
            If Decimal.TryParse(Quantity, qty) AndAlso Decimal.TryParse(UnitAmount, unitAmt) Then
                Dim amt As Decimal
                amt = qty * unitAmt
                If amt > 0 Then Return True
            End If
            Return False
        End Get
    End Property

    Public Sub New()

    End Sub
    Public Sub New(xnLine As XmlNode)
        With xnLine
            Description = .GetText("Description", "")
            Quantity = .GetText("Quantity", "")
            UnitAmount = .GetText("UnitAmount", "")
            ItemCode = .GetText("ItemCode", "")
            AccountCode = .GetText("AccountCode", "")
            TaxType = .GetText("TaxType", "")
            DiscountRate = .GetText("DiscountRate", "")
            LineItemID = .GetText("LineItemID", "")
            TaxAmount = .GetText("TaxAmount", "")
            LineAmount = .GetText("LineAmount", "")

            ' Each TrackingCategory child becomes one entry, in document order.
            For Each xnTrack As XmlNode In xnLine.SelectNodes("Tracking/TrackingCategory")
                Tracking.Add(New TrackingCategory With {.Name = xnTrack.GetText("Name", ""), .Option = xnTrack.GetText("Option", "")})
            Next
        End With
    End Sub

    ''' <summary>
    ''' An empty name is ignored. A known name has its option replaced even by an empty value, but
    ''' an unknown name is added only when it has a non-empty option.
    ''' </summary>
    Public Sub SetTrackingCategory(name As String, [option] As String)
        If String.IsNullOrEmpty(name) Then Return
        Dim exst = FindTrackingCategory(name)
        If exst IsNot Nothing Then
            exst.Option = [option]
        Else
            If Not String.IsNullOrEmpty([option]) Then
                Tracking.Add(New TrackingCategory With {.Name = name, .Option = [option]})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first category whose name equals the given one, or Nothing.
    ''' </summary>
    Public Function FindTrackingCategory(name As String) As TrackingCategory
        For Each ln In Tracking
            If ln.Name = name Then Return ln
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a standalone document whose root is the LineItem element and returns its markup.
    ''' </summary>
    Public Function ToXml() As String
        Dim xdoc = New XmlDocument

        With xdoc.AppendChild(xdoc.CreateElement("LineItem"))
            .SetText("Description", _Description, True)
            .SetText("Quantity", _Quantity, True)
            .SetText("UnitAmount", _UnitAmount, True)
            .SetText("ItemCode", _ItemCode, True)
            .SetText("AccountCode", _AccountCode, True)
            .SetText("TaxType", _TaxType, True)
            .SetText("DiscountRate", _DiscountRate, False)
            .SetText("LineItemID", _LineItemID, False)
            ' The Tracking wrapper is written only when at least one category exists.
            If Tracking.Count > 0 Then
                With .AppendChild(xdoc.CreateElement("Tracking"))
                    For Each tr In Tracking
                        With .AppendChild(xdoc.CreateElement("TrackingCategory"))
                            .SetText("Name", tr.Name, True)
                            .SetText("Option", tr.Option, True)
                        End With
                    Next
                End With
            End If
        End With
        Return xdoc.OuterXml
    End Function
End Class
