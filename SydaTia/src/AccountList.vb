Imports System.Xml

Public Class AccountList
    Inherits List(Of XeroAccount)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(xml As XmlNode)
        LoadXml(xml)
    End Sub

    ''' <summary>
    ''' The leading // makes the search cover the whole document that holds the node, not just what
    ''' lies beneath it; matches are appended, so loading twice gives duplicates.
    ''' </summary>
    Public Sub LoadXml(xml As XmlNode)
        'Response/Accounts/Account
        For Each n As XmlNode In xml.SelectNodes("//Accounts/Account")
            Me.Add(New XeroAccount(n))
        Next
    End Sub
    Public Sub LoadXmlPP(xml As XmlNode)
        ' Prepayment elements become XeroAccount objects and are appended to the same list,
        ' alongside any accounts already loaded.
        For Each n As XmlNode In xml.SelectNodes("//Prepayments/Prepayment")
            Me.Add(New XeroAccount(n))
        Next
    End Sub

    Default Public ReadOnly Property Item(AccountCode As String) As XeroAccount
        Get
            ' Linear scan; the first account with a matching code wins, and Nothing comes back
            ' when none matches.
            For Each xa As XeroAccount In Me
                If xa.Code = AccountCode Then
                    Return xa
                End If
            Next

            Return Nothing
        End Get
    End Property
End Class
