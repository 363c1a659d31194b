Imports System.Xml

''' <summary>
''' A list of purchase orders.
''' </summary>
''' <remarks>This class is designed to load the result of a call to GetPurchaseOrders, GetPurchaseOrder 
''' and contains a number of features to control which purchase orders are processed. GetPurchaseOrder will
''' typically return a list of one item.</remarks>
Public Class PurchaseOrderList
    Inherits List(Of XeroPurchaseOrder)

    ''' <summary>
    ''' Holds the last document passed to LoadXml.
    ''' </summary>
    Private purchaseOrders As XmlDocument

    ''' <summary>
    ''' Create an empty purchase order list.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Create a list of purchase orders from XML.
    ''' </summary>
    ''' <param name="xml"></param>
    Public Sub New(xml As XmlDocument)
        LoadXml(xml)
    End Sub

    ''' <summary>
    ''' Load data from a xml document.
    ''' </summary>
    ''' <param name="xml"></param>
    Public Sub LoadXml(xml As XmlDocument)

        purchaseOrders = xml

        Try
            ' The path is relative to the document, so the root element must be Response; any
            ' other root loads nothing. On failure, orders added before the error stay in the
            ' list.
            For Each xn As XmlNode In xml.SelectNodes("Response/PurchaseOrders/PurchaseOrder")
                Add(New XeroPurchaseOrder(xn))
            Next

        Catch ex As Exception

            Throw New Exception("Error occured while loading Purchase Orders", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Load purchase orders from another list
    ''' </summary>
    ''' <param name="listToAdd">The list of purchase orders to add to this list</param>
    ''' <param name="performUpdate">When True any purchase orders in the original list are removed and the updated purchase order is added to the back of the list.</param>
    Public Sub Load(listToAdd As PurchaseOrderList, performUpdate As Boolean)

        ' A Nothing list with performUpdate True passes this check, but the loops below then throw
        ' NullReferenceException anyway.
        If listToAdd Is Nothing AndAlso performUpdate = False Then
            Throw New NullReferenceException()
        End If

        'To use an update functionality make sure to set performUpdate = true, this will 
        'remove the original purchase order from the list. The updated purchase order is then added 
        'to the end of the list
        If performUpdate AndAlso Me.Count > 0 Then
            ' Orders are matched by PurchaseOrderID through Find. An order with an empty ID never
            ' matches, so it is only appended. Only the first match is removed.
            For Each thenewpo As XeroPurchaseOrder In listToAdd
                Dim theolderpo As XeroPurchaseOrder = Find(thenewpo.PurchaseOrderID)
                If theolderpo IsNot Nothing Then Remove(theolderpo)
            Next
        End If

        ' Without performUpdate, an order already present is kept twice.
        For Each thenewpo As XeroPurchaseOrder In listToAdd
            Add(thenewpo)
        Next

    End Sub

    ''' <summary>
    ''' Search list for a purchase order with a specified ID.
    ''' </summary>
    ''' <param name="purchaseOrderID">The ID of the purchase order to locate</param>
    ''' <returns>The purchase order if found, otherwise this method returns NULL</returns>
    Public Function Find(purchaseOrderID As String) As XeroPurchaseOrder

        ' A Nothing or empty ID returns Nothing without scanning. The first match wins.
        If Not String.IsNullOrEmpty(purchaseOrderID) Then
            For Each xp As XeroPurchaseOrder In Me
                If xp.PurchaseOrderID = purchaseOrderID Then
                    Return xp
                End If
            Next
        End If

        Return Nothing

    End Function

End Class
