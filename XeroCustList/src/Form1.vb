' Shows contacts fetched through Main.XeroMgr in a details list, lets the user search the customer
' names and writes the selected customer to Customer.xml as XML. The column order set at load
' fixes the subitem indices that createXMLCust reads back. A search cursor is kept as text in the
' Row control, so repeated searches step forward through matches. Writing the file hides the form
' and ends the program.
Imports System.IO
Imports System.Security

Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Form2.PrivateAppAuth(PvtConsumerKey, PvtConsumerSecret, ToolStripStatusLabel1, False)

        ' Form2.PrivateAppAuth runs first, before the contact list is requested.
        Dim XeroList As SydaTia.XeroContactList = Main.XeroMgr.GetContactsList(SydaTia.XeroURLBuilder.MethodName.Contains, "", "Name", "Name")
        With ListView1
            .Columns.Clear()
            .View = System.Windows.Forms.View.Details ' set the view to the Details view
            ' Subitem indices follow this order: 0 name, 1 address, 2 suburb, 3 city, 4 post code,
            ' 5 phone, 6 mobile, 7 email.
            .Columns.Add("Customer", 250) 'add columns to show 
            .Columns.Add("Address", 140) 'add columns to show 
            .Columns.Add("Suburb", 140) 'add columns to show 
            .Columns.Add("City", 140) 'add columns to show 
            .Columns.Add("Post Code", 40) 'add columns to show 
            .Columns.Add("Phone Num", 40) 'add columns to show 
            .Columns.Add("Mobile", 40) 'add columns to show 
            .Columns.Add("Email", 240) 'add columns to show 
            .GridLines = True
            For t = 0 To XeroList.Count - 1
                Dim Custitem = .Items.Add(XeroList(t).Name)
                ' Each row reads only the first address, and the phones at indices 1 and 3 fill
                ' the Phone Num and Mobile columns.
                Custitem.SubItems.Add(XeroList(t).Addresses(0).AddressLine1)
                Custitem.SubItems.Add(XeroList(t).Addresses(0).AddressLine2)
                Custitem.SubItems.Add(XeroList(t).Addresses(0).AddressLine3)
                Custitem.SubItems.Add(XeroList(t).Addresses(0).PostalCode)
                Custitem.SubItems.Add(XeroList(t).Phones(1).PhoneNumber)
                Custitem.SubItems.Add(XeroList(t).Phones(3).PhoneNumber)
                Custitem.SubItems.Add(XeroList(t).EmailAddress)
            Next
        End With

    End Sub
    ''' <summary>
    ''' Builds the XML from the first selected row only, so a row must be selected before calling.
    ''' The Suburb column goes to AddressLine2, the City column to City, the Phone Num column to
    ''' Phone and the Mobile column to Phone2. The vbCr breaks only add whitespace between elements.
    ''' </summary>
    Function createXMLCust() As String
        Dim xmlFile As String

        With ListView1
            ' Escape turns markup characters into entities, for example "A&B" becomes "A&amp;B".
            xmlFile = "<Products><Customer><LinkedCustomerID/> " + vbCr + _
                "<Name>" + SecurityElement.Escape(.SelectedItems(0).SubItems(0).Text) + "</Name>" + _
                "<AddressLine1>" + SecurityElement.Escape(.SelectedItems(0).SubItems(1).Text) + "</AddressLine1> " + vbCr + _
                "<AddressLine2>" + SecurityElement.Escape(.SelectedItems(0).SubItems(2).Text) + "</AddressLine2>" + _
                "<City>" + SecurityElement.Escape(.SelectedItems(0).SubItems(3).Text) + "</City>  <State /> " + vbCr + _
                "<PostalCode>" + SecurityElement.Escape(.SelectedItems(0).SubItems(4).Text) + "</PostalCode>" + _
                "<Region />  <Country />  <LinkedJobID />  <JobName /> " + vbCr + _
                "<JobAddressLine1 />  <JobAddressLine2 />  <JobCity />  <JobState /> " + vbCr + _
                "<JobPostalCode />  <JobRegion />  <JobCountry />  " + _
                "<Phone>" + SecurityElement.Escape(.SelectedItems(0).SubItems(5).Text) + "</Phone>" + _
                "  <VisitDate /> " + vbCr + _
                "<VisitTime />  " + _
                "<Email>" + SecurityElement.Escape(.SelectedItems(0).SubItems(7).Text) + "</Email>" + _
                "  <Phone2>" + SecurityElement.Escape(.SelectedItems(0).SubItems(6).Text) + "</Phone2> " + _
                " <Phone3 /> " + vbCr + "<Phone4 />  <Phone5 />" + _
                "<PromiseDate/><JobNumber/><PropertyDetails><Occupied>False</Occupied> " + vbCr + _
                "<Zone/><Map/><Phase/><Tract/><Block/><Lot/></PropertyDetails>" + _
                "</Customer></Products> "

        End With

        Return xmlFile
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' createXMLCust reads SelectedItems(0), so it is only called once at least one row is
        ' selected.
        If ListView1.SelectedItems.Count = 0 Then

            MsgBox("You must select a customer from the list", MsgBoxStyle.Critical, "No customer")

        Else
            CreateCustXMLFile(createXMLCust())

        End If
        
    End Sub

    ''' <summary>
    ''' The StreamWriter replaces any existing Customer.xml. After the write the form is hidden and
    ''' End stops the whole program, so no later code in the caller runs.
    ''' </summary>
    Sub CreateCustXMLFile(ByVal myText As String)
        Dim Fstream As StreamWriter
        Fstream = New StreamWriter(directory + "Customer.xml")
        Fstream.Write(myText)
        Fstream.Close()

        Me.Visible = False

        End
    End Sub
  
    Private Sub Search_TextChanged(sender As Object, e As EventArgs) Handles Search.TextChanged
        ' Resets the cursor before the first row, so a changed term is searched again from the top
        ' of the list.
        Row.Text = -1
    End Sub

    Private Sub Search_KeyDown(sender As Object, e As KeyEventArgs) Handles Search.KeyDown
        ' Clearing the search box also resets the cursor, so the next term starts from the top.
        If IIf(IsDBNull(Search.Text), "", Search.Text) = "" Then
            Row.Text = -1

        End If



        If e.KeyCode = Keys.Enter Then
            runSearchItem()
        End If

    End Sub
    ''' <summary>
    ''' Takes the first row after the cursor whose customer name contains the term, selects it and
    ''' stores its index as the new cursor. For example, with matches at rows 2 and 5 and the cursor
    ''' at -1, the first call selects row 2. The second call selects row 5. A third call finds
    ''' nothing and leaves the cursor at 5.
    ''' </summary>
    Sub runSearchItem()

        If IIf(IsDBNull(Search.Text), "", Search.Text) = "" Then Exit Sub

        ' CDbl("") would throw, so an empty cursor starts before the first row.
        If IIf(IsDBNull(Row.Text), "", Row.Text) = "" Then
            Row.Text = -1
        End If

        Dim str As String
        Dim itm As ListViewItem
        Dim rowIndex As Integer = 0

        With ListView1
            If .Items.Count > 0 Then

                For Each itm In ListView1.Items

                    str = itm.SubItems(0).Text
                    ' InStr with CompareMethod.Text ignores case, and a result above 0 means the
                    ' term was found anywhere in the name. Because And does not short-circuit,
                    ' CDbl(Row.Text) is evaluated for every row.
                    If InStr(1, str, Search.Text, CompareMethod.Text) > 0 And rowIndex > CDbl(Row.Text) Then

                        .Items(rowIndex).Selected = True

                        Row.Text = rowIndex

                        Exit For
                    End If
                    rowIndex += 1

                Next
            End If
        End With

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs)
        runSearchItem()
    End Sub

   
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        runSearchItem()
    End Sub


    Private Sub Button2_Click_1(sender As Object, e As EventArgs) Handles Button2.Click
        ' Writes the literal text Nothing as the file content, then hides the form and ends the
        ' program like a normal save.
        CreateCustXMLFile("Nothing")

    End Sub
End Class
