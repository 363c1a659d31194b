Imports System.Xml

Public Class XeroContactList
    Inherits List(Of XeroContact)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(xml As XmlDocument)
        LoadXml(xml)
    End Sub

    Public Sub LoadXml(xml As XmlDocument)
        Try
            ' The path is relative to the document, so its root must be Response. Any failure is
            ' rethrown and contacts added before it stay.
            For Each xeroContact As XmlNode In xml.SelectNodes("Response/Contacts/Contact")
                Me.Add(New XeroContact(xeroContact))
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub LoadXml(customXml As String, xpath As String)
        'adding custom xml and xpath version

        Try
            Dim d As New XmlDocument
            d.XmlResolver = Nothing
            d.LoadXml(customXml)
            For Each xeroContact As XmlNode In d.SelectNodes(xpath)
                Me.Add(New XeroContact(xeroContact))
            Next
        Catch ex As Exception
            ' Failures go to the user in a message box and are rethrown.
            MsgBox("debug: " & ex.Message)
            Throw
        End Try

    End Sub

    Default Public Overloads ReadOnly Property Item(contactID As String) As XeroContact
        Get
            For Each xc As XeroContact In Me
                ' Case-sensitive comparison; the first matching contact wins.
                If xc.ContactID.Equals(contactID) Then
                    Return xc
                End If
            Next

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Matches by contact id, not by object reference.
    ''' </summary>
    Public Overloads Function Contains(contactID As String) As Boolean
        Return Me(contactID) IsNot Nothing
    End Function

End Class
