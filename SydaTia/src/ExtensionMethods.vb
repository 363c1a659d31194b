Imports System.Xml

Module ExtensionMethods
    ''' <summary>
    ''' Extension for XmlNode that gets the text of the given child element, or the default if it is not present
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function GetText(xn As XmlNode, name As String, Optional [default] As String = "") As String
        If xn Is Nothing Then Return [default]
        ' Reads only the first direct child element with this exact name. InnerText joins the text
        ' of all its descendants.
        Dim xnc = xn(name)
        If xnc Is Nothing Then Return [default]
        Return xnc.InnerText
    End Function

    ''' <summary>
    ''' Extension for XmlNode that sets text for given child element. If the child is not present it 
    '''   will be created and, if createNodeForBlankValue is true, the node will be set up even if
    '''   the value is a blank string
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Sub SetText(xn As XmlNode, name As String, value As String,
                               Optional createNodeForBlankValue As Boolean = True)
        If xn Is Nothing Then Exit Sub
        Dim xnc = xn(name)
        If xnc IsNot Nothing Then
            xnc.InnerText = value
        Else
            ' An existing child is still overwritten with a blank value. Only creation is skipped.
            If Not createNodeForBlankValue AndAlso String.IsNullOrEmpty(value) Then Exit Sub
            ' xn must belong to a document, because an XmlDocument's own OwnerDocument is Nothing.
            xnc = xn.OwnerDocument.CreateElement(name)
            xnc.InnerText = value
            xn.AppendChild(xnc)
        End If
    End Sub

    <Runtime.CompilerServices.Extension>
    Public Function GetDate(xn As XmlNode, itemName As String,
                            Optional [default] As DateTime = Nothing) As DateTime
        Try
            ' Parsing uses the current culture. A missing element gives a blank string, which
            ' fails and returns the default (DateTime.MinValue if none is given).
            Return DateTime.Parse(xn.GetText(itemName))
        Catch ex As Exception
            Return [default]
        End Try
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetIntEnum(xn As XmlNode, itemName As String,
                            enumType As Type, Optional [default] As Integer = 0) As Object
        Try
            ' Names match ignoring case, and numeric text is also accepted.
            Return [Enum].Parse(enumType, xn.GetText(itemName), True)
        Catch ex As Exception
            Return [default]
        End Try
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetBool(xn As XmlNode, itemName As String,
                            Optional [default] As Boolean = False) As Boolean
        Try
            ' Only "True" or "False" parse, in any case. Text such as "1" or "0" returns the
            ' default.
            Return Boolean.Parse(xn.GetText(itemName))
        Catch ex As Exception
            Return [default]
        End Try
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function AddNewChild(xn As XmlNode, name As String) As XmlNode
        If xn Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(name) Then Return Nothing
        Dim xDoc As XmlDocument
        Try
            ' A document creates its own elements, so a new root element needs the document
            ' itself.
            If TypeOf (xn) Is XmlDocument Then xDoc = DirectCast(xn, XmlDocument) Else xDoc = xn.OwnerDocument
            Dim ret As XmlElement = xDoc.CreateElement(name)
            xn.AppendChild(ret)
            Return ret
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Tries to return the string of the token and returns nullValue (blank by default) if the token is null
    ''' </summary>
    ''' <param name="jToken">Any newtonsoft JToken object or value</param>
    ''' <param name="nullValue">The string to return if the one tried is null</param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension()>
    Public Function TryToString(jToken As Newtonsoft.Json.Linq.JToken, Optional nullValue As String = "") As String
        ' A JSON null is a token, not Nothing, so its own string form is returned instead of
        ' nullValue.
        If jToken IsNot Nothing Then
            Return jToken.ToString()
        End If
        Return nullValue
    End Function


End Module
