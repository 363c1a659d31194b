' Holds one account read from an XML node, copying each child element's text into a property and
' turning the Type and Class texts into enum values. A failed enum or Boolean parse leaves a zero
' or False value in place of an exception, so a partial node still builds an object.
Imports System.Xml

Public Class XeroAccount

    Public Property AccountID() As String
    Public Property Code() As String
    Public Property Name() As String
    Public Property Type() As XeroAccountType
    Public Property TaxType() As String
    Public Property Description() As String
    Public Property SystemAccount() As String 'yes no
    Public Property [Class]() As XeroAccountClassType
    Public Property ReportingCode() As String
    Public Property EnablePaymentsToAccount() As Boolean

    Public ReadOnly Property NameAndClass() As String
        Get
            Return Me.Name & " (" & Me.[Class].ToString & ")"
        End Get
    End Property

    Public Sub New()

    End Sub
    Public Sub New(xnAccount As XmlNode)

        With xnAccount
            AccountID = .GetText("AccountID")
            Code = .GetText("Code")
            Name = .GetText("Name")
            ' Enum.Parse matches member names case-sensitively and also accepts numeric text; any
            ' failure falls to the zero member through TryParseEnum.
            Type = TryParseEnum(.GetText("Type"), GetType(XeroAccountType), 0)
            TaxType = .GetText("TaxType")
            Description = .GetText("Description")
            SystemAccount = .GetText("SystemAccount")
            [Class] = TryParseEnum(.GetText("Class"), GetType(XeroAccountClassType), 0)
            ReportingCode = .GetText("ReportingCode")
            ' On absent or unparseable text TryParse sets the property to False, so the outcome is
            ' ignored here.
            Boolean.TryParse(.GetText("EnablePaymentsToAccount"), EnablePaymentsToAccount)

        End With

    End Sub

    Private Function TryParseEnum(data As String, enumType As Type, Optional [default] As Integer = 0) As Object
        Try
            ' The result is boxed and assigned by the caller to an enum property, so the 0
            ' returned on failure becomes that enum's zero member.
            Return [Enum].Parse(enumType, data)
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class
