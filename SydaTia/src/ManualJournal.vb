Imports System.Xml

''' <summary>
''' Date defaults to the moment the object is made and LineAmountTypes to NoTax, so a caller who
''' sets only Narration and JournalLines still gets a complete document from CreateXml.
''' </summary>
Public Class ManualJournal
    Public Property Narration As String
    Public Property [Date] As Date = DateTime.Now
    Public Property LineAmountTypes As XeroLineAmountType = XeroLineAmountType.NoTax
    ''' <summary>
    ''' CreateXml writes one JournalLine element per entry, in list order; the two-line test writes
    ''' 10 and -10 and reads them back at positions 0 and 1.
    ''' </summary>
    Public Property JournalLines As New List(Of JournalLine)

    Public Class JournalLine
        ''' <summary>
        ''' Debits are positive and credits negative; the lines of a journal must add up to zero.
        ''' </summary>
        Public Property LineAmount As String
        Public Property AccountCode As String
        Public Property Description As String
        Public Property TaxType As String
    End Class

    ''' <summary>
    ''' The ManualJournals document that AddManualJournal posts.
    ''' </summary>
    Public Function CreateXml() As String
        Dim xml As New XmlDocument
        With xml.AddNewChild("ManualJournals").AddNewChild("ManualJournal")
            .SetText("Narration", Narration, True)
            ' Only the calendar day is written, in year-month-day form with two-digit month and
            ' day; the time of day is dropped.
            .SetText("Date", Me.Date.ToString("yyyy-MM-dd"), True)
            .SetText("LineAmountTypes", LineAmountTypes.ToString, True)
            Dim xnLines As XmlNode = .AddNewChild("JournalLines")
            For Each line As JournalLine In JournalLines
                With xnLines.AddNewChild("JournalLine")
                    .SetText("LineAmount", line.LineAmount, True)
                    .SetText("AccountCode", line.AccountCode, True)
                    .SetText("Description", line.Description, False)
                    .SetText("TaxType", line.TaxType, False)
                End With
            Next
        End With
        Return xml.OuterXml
    End Function
End Class
