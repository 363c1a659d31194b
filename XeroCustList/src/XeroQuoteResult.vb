''' <summary>
''' Shows the quote result after Form2 closes: loading hides Form2, each Timer1 tick hides Form1,
''' and Button1 ends the whole application through End.
''' </summary>
Public Class XeroQuoteResult

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        End
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Form1.Hide()
    End Sub

    Private Sub Timer1_Tick_1(sender As Object, e As EventArgs) Handles Timer1.Tick

    End Sub

    Private Sub XeroQuoteResult_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Form2.Hide()
    End Sub
End Class
