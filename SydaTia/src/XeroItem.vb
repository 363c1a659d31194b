' Builds an item record from an XML item node, or from just an ID, holding its code, name, sale
' and purchase settings and inventory values as strings and flags. Only ItemID and Code are
' required in the XML; other missing elements fall back to an empty string or a default flag, and
' purchase and sales fields come from optional PurchaseDetails and SalesDetails groups.
Imports System.Xml

Public Class XeroItem
    ''' <summary>
    ''' Settable only inside a constructor; the parameterless constructor leaves it Nothing.
    ''' </summary>
    ReadOnly Property ItemID As String
    Property Code As String = String.Empty
    Property Name As String = String.Empty
    Property IsSold As Boolean = True
    Property IsPurchased As Boolean = True
    Property Description As String = String.Empty
    Property PurchaseDescription As String = String.Empty
    Property PurchaseUnitPrice As String = String.Empty
    Property PurchaseAccountCode As String = String.Empty
    Property PurchaseTaxType As String = String.Empty
    Property SalesUnitPrice As String = String.Empty
    Property SalesAccountCode As String = String.Empty
    Property SalesTaxType As String = String.Empty
    Property IsTrackedAsInventory As Boolean
    Property InventoryAssetAccountCode As String = String.Empty
    Property TotalCostPool As String = String.Empty
    Property QuantityOnHand As String = String.Empty

    Property CodeNameSeperator As String = ":" ' default=:
    ''' <summary>
    ''' With Code "A1", Name "Widget" and the default separator this returns "A1:Widget"; an empty
    ''' Name still yields "A1:".
    ''' </summary>
    ReadOnly Property CodeAndName As String
        Get
            Return Code & CodeNameSeperator & Name
        End Get
    End Property

    Private itemXml As XmlNode

    Sub New()
        MyBase.New
    End Sub
    Sub New(itemID As String)
        MyBase.New
        Me.ItemID = itemID
    End Sub
    Sub New(xml As XmlNode)
        MyBase.New

        itemXml = xml                                   ' record the xml so it can be used later

        ' Unlike the GetValue reads, a missing ItemID or Code element makes Item return Nothing
        ' and InnerText throw, so construction fails.
        ItemID = xml.Item("ItemID").InnerText
        Code = xml.Item("Code").InnerText
        Name = GetValue(xml, "Name")

        IsSold = xml.GetBool("IsSold", True)
        IsPurchased = xml.GetBool("IsPurchased", True)
        Description = GetValue(xml, "Description")
        PurchaseDescription = GetValue(xml, "PurchaseDescription")

        Dim e As XmlNode = xml.Item("PurchaseDetails")
        If e IsNot Nothing Then
            PurchaseUnitPrice = GetValue(e, "UnitPrice")
            PurchaseAccountCode = GetValue(e, "AccountCode")
            PurchaseTaxType = GetValue(e, "TaxType")
        End If

        e = xml.Item("SalesDetails")
        If e IsNot Nothing Then
            SalesUnitPrice = GetValue(e, "UnitPrice")
            SalesAccountCode = GetValue(e, "AccountCode")
            SalesTaxType = GetValue(e, "TaxType")
        End If

        IsTrackedAsInventory = xml.GetBool("IsTrackedAsInventory", False)
        InventoryAssetAccountCode = xml.GetText("InventoryAssetAccountCode", "")
        TotalCostPool = xml.GetText("TotalCostPool", "")
        QuantityOnHand = xml.GetText("QuantityOnHand", "")

    End Sub
    ''' <summary>
    ''' Any exception, such as the one InnerText raises on a missing child, becomes an empty string.
    ''' </summary>
    Private Function GetValue(xn As XmlNode, name As String) As String
        Try
            Return xn.Item(name).InnerText
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
End Class
