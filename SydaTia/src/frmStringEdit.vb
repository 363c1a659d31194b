Imports System.IO
Imports System.Xml

Public Class frmStringEdit
    ''' <summary>
    ''' Shows the given string in a window with the option of being read only
    ''' If it is dialog then it blocks the calling thread until it closes down
    ''' </summary>
    ''' <param name="aString">The string to display</param>
    ''' <param name="dialog">If the form is to be modal</param>
    ''' <param name="readOnly">If it is to be read only (or an editor)</param>
    Public Shared Sub Show1(aString As String, Optional dialog As Boolean = False,
                            Optional [readOnly] As Boolean = False)
        Dim fm As New frmStringEdit(aString)
        If [readOnly] Then fm.TextBox1.ReadOnly = True
        If dialog Then
            fm.ShowDialog()
        Else
            fm.Show()
        End If
    End Sub

    ''' <summary>
    ''' Sets up the form with a text box containing this string
    ''' This can be read out when the form has closed
    ''' </summary>
    ''' <param name="aString"></param>
    Public Sub New(aString As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.aString = aString
        TextBox1.Text = aString
    End Sub

    ''' <summary>
    ''' Holds the text that Revert restores. Ok moves it to the current text.
    ''' </summary>
    Private aString As String = ""

    ''' <summary>
    ''' Gets the content of the text box
    ''' </summary>
    Public ReadOnly Property TheString As String
        Get
            ' Reads the box directly, so text edited and then closed without Ok is still returned.
            Return TextBox1.Text
        End Get
    End Property

    ''' <summary>
    ''' Abandon changes
    ''' </summary>
    Private Sub btnRevert_Click(sender As Object, e As EventArgs) Handles btnRevert.Click
        TextBox1.Text = Me.aString
    End Sub


    ''' <summary>
    ''' Accept changes and save them in with the property TheString
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' Sets the revert point before closing so TheString and a later Revert agree.
        Me.aString = TextBox1.Text
        Me.Close()
    End Sub


    ''' <summary>
    ''' Replace the contents with an XML formatted version of the same data
    ''' </summary>
    Private Sub btnFormatXml_Click(sender As Object, e As EventArgs) Handles btnFormatXml.Click
        TextBox1.Text = FormatXml(TextBox1.Text)
    End Sub

    ''' <summary>
    ''' Align the XML data in a style that is easily human readable
    ''' </summary>
    ''' <param name="xmlString"></param>
    ''' <returns></returns>
    Private Function FormatXml(xmlString As String) As String
        ' Text that is not well-formed XML is returned unchanged.
        Try
            Dim xmlDoc = New XmlDocument()
            xmlDoc.LoadXml(xmlString)
            Dim stringStream = New MemoryStream()
            Dim writer = New XmlTextWriter(stringStream, System.Text.Encoding.UTF8) With {
        .Formatting = Formatting.Indented}
            ' Writes the document's children, including any XML declaration it contains.
            xmlDoc.WriteContentTo(writer)
            writer.Flush()
            ' Writing left the position at the end, so rewind before reading back.
            stringStream.Seek(0, SeekOrigin.Begin)
            Dim reader = New StreamReader(stringStream)
            Return reader.ReadToEnd()
        Catch ex As Exception
            Return xmlString
        End Try
    End Function
End Class
