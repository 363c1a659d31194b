' Flattens XML into a dictionary keyed by bare element name, storing the text read for each
' element, and writes the entries back out as flat sibling elements. Because keys carry no path,
' elements with the same name anywhere share one entry and a later non-empty text replaces an
' earlier one. An optional depth restricts which elements are taken. Empty values are treated as
' absent, so reading a missing key returns the caller's default.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text
Imports System.IO

Public Class XmlIndexer
    Inherits Dictionary(Of String, String)

    ''' <summary>
    ''' Holds the most recent string passed to LoadXml or DumpRead.
    ''' </summary>
    Dim xml As String = String.Empty
    ''' <summary>
    ''' Shared by every instance: once MakeItPretty runs, all later ToXml output in the process is
    ''' indented.
    ''' </summary>
    Private Shared alwaysPretty As Boolean = False

    Public Sub New()
    End Sub

    Public Sub New(xml As String)
        Me.LoadXml(xml, 0)
    End Sub
    Public Sub New(xml As XmlNode)
        ' A Nothing node leaves the dictionary empty instead of throwing.
        If xml Is Nothing Then
            Exit Sub
        End If
        Me.LoadXml(xml.OuterXml, 0)
    End Sub
    Public Sub New(xml As String, depth As Integer)
        Me.LoadXml(xml, depth)
    End Sub
    Public Sub New(xml As XmlNode, depth As Integer)
        If xml Is Nothing Then
            Exit Sub
        End If

        Me.LoadXml(xml.OuterXml, depth)
    End Sub

    ''' <summary>
    ''' Depth 0 takes every element; a positive depth keeps only elements at that depth, where the
    ''' root is 0. For
    ''' &lt;r&gt;&lt;x&gt;&lt;a&gt;1&lt;/a&gt;&lt;/x&gt;&lt;a&gt;2&lt;/a&gt;&lt;/r&gt; with depth 0
    ''' the result is a=2, while depth 2 gives a=1. Elements with no text of their own produce no
    ''' entry.
    ''' </summary>
    Public Sub LoadXml(xml As String, Optional depth As Integer = 0)
        Me.xml = xml
        Using r As New XmlTextReader(New StringReader(xml))
            r.XmlResolver = Nothing
            Dim keyName As String = String.Empty

            ' parse the xml with XmlTextReader.
            Do While r.Read
                With r
                    Select Case .NodeType
                        Case XmlNodeType.Element
                            If depth > 0 Then
                                If Not r.Depth = depth Then
                                    ' Skipping here also leaves keyName unchanged, so text inside
                                    ' a filtered element is checked against the last name kept.
                                    Continue Do
                                End If
                            End If

                            keyName = .Name

                    End Select

                    Select Case .NodeType
                        Case XmlNodeType.Text
                            ' ReadString leaves the reader on the end tag, so the depth tested
                            ' below is the element's own depth, the same one tested for the start
                            ' tag.
                            Dim value As String = .ReadString
                            If depth > 0 Then
                                If Not r.Depth = depth Then
                                    Continue Do
                                End If
                            End If

                            ' An empty text never replaces a value already stored for the same
                            ' name.
                            If Me.ContainsKey(keyName) AndAlso String.IsNullOrEmpty(value) Then
                                Continue Do
                            End If

                            Me(keyName, "") = value

                    End Select


                End With
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Get returns the default for a missing key. Set replaces an empty value with the default and
    ''' stores nothing if that is empty too, so Me("k") = "" keeps any earlier value while Me("k",
    ''' "n/a") = "" stores "n/a".
    ''' </summary>
    Default Public Overloads Property Item(key As String, Optional [default] As String = "") As String
        Get
            If MyBase.ContainsKey(key) Then
                Return MyBase.Item(key)
            Else
                Return [default]
            End If
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                value = [default]
            End If

            If String.IsNullOrEmpty(value) Then
                Exit Property
            End If

            MyBase.Item(key) = value
        End Set
    End Property


    Public Shared Sub MakeItPretty()
        alwaysPretty = True
    End Sub

    Public Function ToXml(Optional rootElement As String = "", Optional formatXml As Boolean = False) As String
        'if rootElement exists then wrap data in it.
        Dim full As String
        Using sw As New StringWriter
            Using xtw As New XmlTextWriter(sw)
                If alwaysPretty = True Or formatXml = True Then
                    xtw.Formatting = Formatting.Indented
                    xtw.Indentation = 2
                End If

                ' With no root name the entries are written as bare sibling elements.
                If rootElement.Length > 0 Then
                    xtw.WriteStartElement(rootElement)
                End If

                'not using keyNames here.
                Me.ToXml(xtw, SaveMode.All)

                If rootElement.Length > 0 Then
                    xtw.WriteEndElement()
                End If
            End Using

            full = sw.ToString
        End Using

        Return full
    End Function

    Enum SaveMode
        All
        OnlyKeyNames
        ExcludeKeyNames
    End Enum

    ''' <summary>
    ''' All and OnlyKeyNames share one path: given names are written in the given order, even names
    ''' not present, which come out as empty elements; with no names every key is written.
    ''' ExcludeKeyNames writes every key not listed.
    ''' </summary>
    Public Sub ToXml(ByVal xtw As XmlTextWriter, mode As XmlIndexer.SaveMode, ParamArray keyNames() As String)
        If mode = SaveMode.All Or mode = SaveMode.OnlyKeyNames Then
            Dim keys As List(Of String) = If(keyNames Is Nothing OrElse keyNames.Length = 0, New List(Of String)(Me.Keys), New List(Of String)(keyNames))
            For Each key As String In keys
                xtw.WriteStartElement(key)
                xtw.WriteString(Me(key, ""))
                xtw.WriteEndElement()
            Next
        ElseIf mode = SaveMode.ExcludeKeyNames Then
            'build a list of keys to exclude
            Dim exclude As New List(Of String)(keyNames)
            For Each key As String In Me.Keys
                If exclude.Contains(key) Then
                    Continue For
                End If
                xtw.WriteStartElement(key)
                xtw.WriteString(Me(key, ""))
                xtw.WriteEndElement()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lists each text node as "(text depth)name: text(element depth)". The arguments are evaluated
    ''' left to right and ReadString moves to the end tag, so
    ''' &lt;r&gt;&lt;a&gt;1&lt;/a&gt;&lt;/r&gt; gives "(2)a: 1(1)".
    ''' </summary>
    Private Function DumpRead(ByVal xml As String) As String
        Dim data As New StringBuilder
        Me.xml = xml
        Dim r As New XmlTextReader(New StringReader(xml))
        r.XmlResolver = Nothing
        Dim key As String = String.Empty
        ' parse the xml with XmlTextReader.
        Do While r.Read
            With r
                Select Case .NodeType
                    Case XmlNodeType.Element
                        key = .Name
                    Case XmlNodeType.Text
                        data.AppendLine(String.Format("({0}){1}: {2}({3})", .Depth.ToString, key, .ReadString, .Depth))
                End Select
            End With
        Loop


        r.Close()

        Return data.ToString
    End Function

End Class
