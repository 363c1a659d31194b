' The library's example: connects to Xero with a token file (access;refresh;tenant) and prints the
' organisation's name and its contacts.
' SydaTiaExample <token file> <client id> <client secret> [API address] [token address]
Module Example
    Sub Main(args As String())
        If args.Length > 3 Then SydaTia.XeroURLBuilder.APIURL = args(3)
        If args.Length > 4 Then SydaTia.XeroURLBuilder.TokenURL = args(4)
        Using log As New SydaTia.Logging
            Dim xero As New SydaTia.XeroManager(log) With {.ClientId = args(1), .ClientSecret = args(2)}
            If Not xero.PerformOAuth2(args(0)) Then
                Console.WriteLine("Cannot connect to Xero: " & xero.LastError)
                Environment.ExitCode = 1
                Return
            End If
            Console.WriteLine(xero.OrgName)
            For Each contact As SydaTia.XeroContact In xero.GetContactsList("Name")
                Console.WriteLine("  " & contact.Name & "  " & contact.EmailAddress)
            Next
        End Using
    End Sub
End Module
