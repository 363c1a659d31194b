' Turns payment, prepayment and bank transaction XML elements into flat XeroPayment records, and
' writes a payment back out as a Payment XML string. The XML constructor reads fields through
' several XmlIndexer passes and branches on the element's name. Later passes overwrite what
' earlier ones set, so the order of the blocks decides which element fills InvoiceNumber, Type and
' Reference. PaymentList has one loader per element kind; each loader appends records and never
' clears the list. A date that is missing or will not parse is held as Date.MinValue and written
' out as an empty Date element.
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports NewtonSoft.Json.Linq


Public Class XeroPayment

    Private _PaymentID As String
    Private _InvoiceID As String
    Public _InvoiceNumber As String
    Private _AccountID As String
    Private _Code As String
    ''' <summary>
    ''' Holds Date.MinValue when the source date is missing or will not parse; ToDateString reads
    ''' year 1 as "no date".
    ''' </summary>
    Private _Date As Date
    Private _Amount As String
    Private _Reference As String
    Private _Type As String
    Private _Status As String
    Private _oPaymentID As String
''' <summary>
''' Read from PrepaymentID for every element kind, so on a Prepayment it matches PaymentID.
''' </summary>
Private _PrePaymentID As String
    Private _Total As String
    Private _Customer As String

    Public Property Customer As String
        Get
            Return _Customer
        End Get
        Set(value As String)
            _Customer = value
        End Set
    End Property

    Public Property PrePaymentID() As String
        Get
            Return _PrePaymentID
        End Get
        Set(ByVal Value As String)
            _PrePaymentID = Value
        End Set
    End Property

    Public Property oPaymentID() As String
        Get
            Return _oPaymentID
        End Get
        Set(value As String)
            _oPaymentID = value
        End Set
    End Property

    Public Property Total As String
        Get
            Return _Total
        End Get
        Set(value As String)
            _Total = value
        End Set
    End Property

    Public Property PaymentID As String
        Get
            Return _PaymentID
        End Get
        Set(value As String)
            _PaymentID = value
        End Set
    End Property

    Public Property Type As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property

    Public Property InvoiceID As String
        Get
            Return _InvoiceID
        End Get
        Set(value As String)
            _InvoiceID = value
        End Set
    End Property

    Public Property InvoiceNumber As String
        Get
            Return _InvoiceNumber
        End Get
        Set(value As String)
            _InvoiceNumber = value
        End Set
    End Property

    Public Property AccountID As String
        Get
            Return _AccountID
        End Get
        Set(value As String)
            _AccountID = value
        End Set
    End Property

    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    Public Property [Date] As Date
        Get
            Return _Date
        End Get
        Set(value As Date)
            _Date = value
        End Set
    End Property

    Public Property Amount As String
        Get
            Return _Amount
        End Get
        Set(value As String)
            _Amount = value
        End Set
    End Property

    Public Property Reference As String
        Get
            Return _Reference
        End Get
        Set(value As String)
            _Reference = value
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the text of the first Name child under the first Contact element, or Nothing if
    ''' there is no such Name.
    ''' </summary>
    Function GetCustomerDetails(xml As XmlNode) As String
        Dim xnNode As XmlNode

        For Each xnNode In xml("Contact")
            If xnNode.Name = "Name" Then
                Return xnNode.InnerText
            End If
        Next
    End Function

    ''' <summary>
    ''' Same search as GetCustomerDetails, but under Invoice for InvoiceNumber; any exception is
    ''' swallowed and Nothing is returned.
    ''' </summary>
    Function GetInvoiceDetails(xml As XmlNode) As String

        Dim xnNode As XmlNode

        Try
            For Each xnNode In xml("Invoice")
                If xnNode.Name = "InvoiceNumber" Then
                    Return xnNode.InnerText
                End If
            Next
        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' The path is relative to the given node, so only the first LineItem's Description is
    ''' returned.
    ''' </summary>
    Function GetOverPaymentDetails(xml As XmlNode) As String

        Dim xnNode As XmlNode

        For Each xnNode In xml.SelectSingleNode("LineItems/LineItem")
            If xnNode.Name = "Description" Then
                Return xnNode.InnerText
            End If
        Next


    End Function

    ''' <summary>
    ''' The XML constructor never fills InvoiceID, AccountID or Code, so ToXml falls back to
    ''' InvoiceNumber and Code unless callers set those properties.
    ''' </summary>
    Public Sub New(xml As System.Xml.XmlNode, Optional XeroPaymentto As String = "")


        ' Payment elements leave Customer as Nothing; only these two kinds read a contact name.
        If xml.Name = "BankTransaction" Then
            _Customer = (GetCustomerDetails(xml))
        End If


        If xml.Name = "Prepayment" Then
            _Customer = (GetCustomerDetails(xml))
        End If


        With New XmlIndexer(xml, 4)

            ' This is only a first value: the pass at level 2 overwrites it for every element
            ' except a Prepayment loaded with "XERO".
            _InvoiceNumber = .Item("InvoiceNumber", "")

        End With


        With New XmlIndexer(xml, 1)

            If xml.Name = "Prepayment" Then

                _PaymentID = .Item("PrepaymentID", "")
                ' A prepayment's Amount comes from its Total, so Amount and Total end up with the
                ' same text.
                _Amount = .Item("Total", "")
                _Reference = .Item("Reference", "")
                _Type = .Item("Type", "")

            Else

                _PaymentID = .Item("PaymentID", "")
                _Amount = .Item("Amount", "")

            End If

            _PrePaymentID = .Item("PrepaymentID", "")
            ' For example, an empty Date element makes Date.Parse throw, which leaves MinValue
            ' here.
            _Date = TryParseDate(.Item("Date", ""))
            _Status = .Item("Status", "")
            _oPaymentID = .Item("OverpaymentID", "")
            _Total = .Item("Total", "")
        End With


        With New XmlIndexer(xml, 2)

            If xml.Name = "Prepayment" Then

                ' The check is exact and case-sensitive. With the default "", a prepayment's
                ' Reference replaces its InvoiceNumber.
                If XeroPaymentto <> "XERO" Then
                    _InvoiceNumber = .Item("Reference", "")
                Else

                End If

            Else

                _InvoiceNumber = .Item("InvoiceNumber", "")
                _Type = .Item("Type", "")

            End If

        End With

        ' Lets get the "Customer's Name"

        With New XmlIndexer(xml, 3)

            ' For Payment and BankTransaction, Reference ends up holding the Name value, not a
            ' Reference element; a Prepayment keeps the Reference read in the level-1 pass.
            If xml.Name <> "Prepayment" Then _Reference = .Item("Name", "")

        End With

    End Sub

    ''' <summary>
    ''' InvoiceID wins over InvoiceNumber, and AccountID wins over Code. With InvoiceID empty and
    ''' InvoiceNumber "INV-1", this gives
    ''' &lt;Invoice&gt;&lt;InvoiceNumber&gt;INV-1&lt;/InvoiceNumber&gt;&lt;/Invoice&gt;. The invoice
    ''' number and reference are escaped, so "A &amp; B" is written as "A &amp;amp; B".
    ''' </summary>
    Function ToXml() As String

        Dim xml As String

        ' Placeholders, in order: invoice element, account element, date, raw amount text, escaped
        ' reference.
        xml = "<Payment><Invoice>{0}</Invoice><Account>{1}</Account><Date>{2}</Date><Amount>{3}</Amount><Reference>{4}</Reference></Payment>"

        Dim inv As String = "<InvoiceID>" & _InvoiceID & "</InvoiceID>"
        If String.IsNullOrEmpty(_InvoiceID) Then inv = "<InvoiceNumber>" & System.Security.SecurityElement.Escape(_InvoiceNumber) & "</InvoiceNumber>"
        Dim acc As String = "<AccountID>" & _AccountID & "</AccountID>"
        If String.IsNullOrEmpty(_AccountID) Then acc = "<Code>" & _Code & "</Code>"
        Return String.Format(xml, inv, acc, ToDateString(_Date), _Amount, System.Security.SecurityElement.Escape(_Reference))

    End Function

    ''' <summary>
    ''' Date.Parse follows the current culture. On any failure the result is the default, which is
    ''' Date.MinValue when none is passed.
    ''' </summary>
    Private Function TryParseDate(s As String, Optional [default] As Date = Nothing) As Date
        Try
            Return Date.Parse(s)
        Catch e As Exception
            Return [default]
        End Try
    End Function

    Private Function ToDateString(dte As Date) As String
        ' Year 1 is Date.MinValue, the value TryParseDate gives back on failure, so unset dates
        ' come out as "".
        If dte.Year = 1 Then Return String.Empty
        Return dte.ToString("yyyy-MM-dd")
    End Function

End Class

''' <summary>
''' A list of XeroPayment records built from API XML. Each loader adds to what the list already
''' holds.
''' </summary>
Public Class PaymentList
    Inherits List(Of XeroPayment)


    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(xml As XmlNode)

        LoadXml(xml)

    End Sub

    Public Sub LoadXml(xml As XmlNode)

        ' A path starting with "//" searches the whole owner document, not just the given node's
        ' subtree.
        For Each xn As XmlNode In xml.SelectNodes("//Payments/Payment")

            Add(New XeroPayment(xn))

        Next

    End Sub

    ''' <summary>
    ''' PaymentsGoingTo is passed to every record. "XERO" keeps each prepayment's InvoiceNumber; any
    ''' other value replaces it with the Reference.
    ''' </summary>
    Public Sub LoadXmlPre(xml As XmlNode, Optional PaymentsGoingTo As String = "")

        For Each xn As XmlNode In xml.SelectNodes("//Prepayments/Prepayment")

            Add(New XeroPayment(xn, PaymentsGoingTo))

        Next

    End Sub


    Public Sub LoadBankXml(xml As XmlNode)

        For Each xn As XmlNode In xml.SelectNodes("//BankTransactions/BankTransaction")

            Add(New XeroPayment(xn))

        Next


    End Sub

End Class
