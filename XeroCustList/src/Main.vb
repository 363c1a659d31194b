''' <summary>
''' Loads the Xero consumer key, consumer secret, API URL and token URL from application settings
''' and builds the token file path, then picks a window by the first command-line argument: "quote"
''' shows Form2 modally, disposes it, then shows XeroQuoteResult, and anything else shows Form1.
''' </summary>
Module Main
    Public XeroMgr As SydaTia.XeroManager
    Public Property PvtConsumerSecret As String
    Public Property PvtConsumerKey As String
    Public Property myGUID As String
    Public Property TokenPath As String
    Public Property directory As String = "c:\MeasureToXero\"

    Public myset As New ADODB.Recordset

    Sub main()
        TokenPath = directory & "Token.txt"
        PvtConsumerKey = System.Configuration.ConfigurationSettings.AppSettings("PvtConsumerKey")
        PvtConsumerSecret = System.Configuration.ConfigurationSettings.AppSettings("PvtConsumerSecret")
        SydaTia.XeroURLBuilder.APIURL = System.Configuration.ConfigurationSettings.AppSettings("XeroAPIURL")
        SydaTia.XeroURLBuilder.TokenURL = System.Configuration.ConfigurationSettings.AppSettings("XeroTokenURL")

        Dim cmdLine As String() = System.Environment.GetCommandLineArgs()
        ' Element 0 of GetCommandLineArgs is the program path, so the mode sits at index 1; with
        ' no argument, CallType is empty and Case Else shows Form1.
        Dim CallType As String = If(cmdLine.Length > 1, cmdLine(1), "")
        Select Case CallType
            Case "quote"
                Form2.ShowDialog()

                Form2.Dispose()
                XeroQuoteResult.ShowDialog()
            Case Else
                Form1.ShowDialog()
        End Select

    End Sub

End Module

Public Class ToolStripStatusLabel1

    Sub New()
        MyBase.New()

    End Sub

End Class
