''' <summary>
''' Builds request URLs for the Xero API from a base address, an endpoint path, then either a record
''' ID or a where clause built from filters, then an optional order parameter. Callers choose the
''' endpoint or record through a constructor, add filters with AddFilter, and set OrderBy. They then
''' read the result from ToString or CreateUri, both of which run BuildStatement. The shared xCredID
''' is read by the one-argument constructor, so it must be set before constructing with the
''' Allocations or Prepayments endpoint names.
''' </summary>
Public Class XeroURLBuilder
    ' API Endpoints

    Public Shared Property APIURL As String = "https://api.xero.com/api.xro/2.0/"
    Public Shared Property TokenURL As String = "https://identity.xero.com/connect/token"
    ''' <summary>
    ''' BuildStatement places this after APIURL and always follows it with a slash.
    ''' </summary>
    Public Property EndPoint As String = String.Empty
    ''' <summary>
    ''' When non-empty, BuildStatement appends it as the record path and ignores all filters.
    ''' </summary>
    Public Property ItemID As String = String.Empty
    ''' <summary>
    ''' Shared by every instance, so a value left by one caller affects the next Allocations or
    ''' Prepayments builder.
    ''' </summary>
    Public Shared Property xCredID As String = String.Empty


    ''' <summary>
    ''' One condition of the where clause: with Method None it compares for equality, otherwise it
    ''' becomes a call such as .Contains("x").
    ''' </summary>
    Public Class Filter
        Public Property PropertyName As String
        Public Property Value As String
        Public Property Method As MethodName = MethodName.None
        Public Property CaseSensitive As Boolean = True
        Public Property [Operator] As FilterOperator = FilterOperator.AND
        Public Property UseToString As Boolean = False
        ''' <summary>
        ''' When set with Method None, the comparison becomes =Guid("value") and CaseSensitive has
        ''' no effect.
        ''' </summary>
        Public Property IsGUID As Boolean = False

        Public Sub New(ByVal propertyName As String, ByVal value As String)
            Me.PropertyName = propertyName
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Filters are written in insertion order.
    ''' </summary>
    Public ReadOnly Property Filters As New List(Of Filter)
    ''' <summary>
    ''' Appended without escaping after order=.
    ''' </summary>
    Public Property OrderBy As String = String.Empty

    Public Enum MethodName
        None
        Contains
        StartsWith
        EndsWith
    End Enum

    Public Enum FilterOperator
        [AND]
        [OR]
    End Enum

    Sub New()
    End Sub

    ''' <summary>
    ''' Maps a few special names to nested paths using xCredID; any other name is used as given.
    ''' </summary>
    Sub New(endPoint As String)
        If endPoint = "Allocations" Then
            ' With xCredID "abc", this yields CreditNotes/abc/Allocations.
            Me.EndPoint = "CreditNotes/" & xCredID & "/Allocations"
        ElseIf endPoint = "Prepayments" Then ' Get prepayment allocations for specific bill

            ' If xCredID is empty, that indicates Unalloc Payments AP
            ' > Get all AR Prepayments as well.
            If CStr(IIf(IsDBNull(xCredID), "", xCredID)) = "" Then
                Me.EndPoint = endPoint
            Else
                ' With xCredID "abc", this yields Prepayments/abc/Allocations, the allocations of
                ' that one prepayment.
                Me.EndPoint = "Prepayments/" & xCredID & "/Allocations"
            End If

        ElseIf endPoint = "CustDeposit" Then
            ' CustDeposit is an alias that lists prepayments.
            Me.EndPoint = "Prepayments"
        Else
                Me.EndPoint = endPoint
        End If

    End Sub

    ''' <summary>
    ''' Unlike the one-argument constructor, this uses endPoint verbatim, so Allocations,
    ''' Prepayments and CustDeposit get no mapping.
    ''' </summary>
    Sub New(ByVal endPoint As String, ByVal itemID As String)
        Me.EndPoint = endPoint
        Me.ItemID = itemID
    End Sub

    ''' <summary>
    ''' Adds an equality filter with Method None; by default it compares case-sensitively and joins
    ''' with AND.
    ''' </summary>
    Public Sub AddFilter(ByVal propertyName As String, ByVal value As String,
                         Optional ByVal [operator] As FilterOperator = FilterOperator.AND,
                         Optional ByVal useToString As Boolean = False, Optional ByVal isGUID As Boolean = False, Optional ByVal caseSensitive As Boolean = True)
        Dim newFilter = New Filter(propertyName, value)
        newFilter.Operator = [operator]
        newFilter.UseToString = useToString
        newFilter.IsGUID = isGUID
        newFilter.CaseSensitive = caseSensitive
        Filters.Add(newFilter)
    End Sub

    ''' <summary>
    ''' Adds a Contains, StartsWith or EndsWith filter; unlike the other overload, case sensitivity
    ''' defaults to False.
    ''' </summary>
    Public Sub AddFilter(ByVal propertyName As String, ByVal value As String,
                         ByVal method As MethodName,
                         Optional ByVal [operator] As FilterOperator = FilterOperator.AND, Optional caseSensitive As Boolean = False)
        If method = MethodName.None Then
            ' Passing None falls back to the equality overload with AND forced, so a supplied OR
            ' is not kept.
            AddFilter(propertyName, value, FilterOperator.AND, useToString:=False, isGUID:=False, caseSensitive:=caseSensitive)
            Exit Sub
        End If

        Dim newFilter = New Filter(propertyName, value)
        newFilter.Method = method
        newFilter.Operator = [operator]
        newFilter.CaseSensitive = caseSensitive
        Filters.Add(newFilter)
    End Sub

    Public Sub AddBracketFilter(ByVal propertyName As String, ByVal value As String,
                                Optional ByVal [operator] As FilterOperator = FilterOperator.AND)
    End Sub

    ''' <summary>
    ''' Concatenates APIURL, EndPoint and a slash, then the record ID or an escaped where clause,
    ''' then the order parameter.
    ''' </summary>
    Private Function BuildStatement(Optional ByVal ItemID As String = "") As String
        Dim uriString As String

        uriString = APIURL
        uriString += Me._EndPoint + "/"

        If Me._ItemID.Length > 0 Then
            uriString += Me._ItemID
        ElseIf Me._Filters.Count > 0 Then
            Dim wherePhrase As String = String.Empty
            For Each currentFilter As Filter In Me._Filters
                ' Separators go only between filters, so the first filter's Operator has no
                ' effect.
                If wherePhrase.Length > 0 Then
                    Select Case currentFilter.Operator
                        Case FilterOperator.AND
                            wherePhrase &= " && "
                        Case FilterOperator.OR
                            wherePhrase &= " || "
                    End Select
                End If

                ' Get the where phrase
                wherePhrase &= currentFilter.PropertyName

                With currentFilter
                    ' For example, Name with value "Bob" and CaseSensitive False gives
                    ' Name.ToLower()=="bob", and with Method Contains it gives
                    ' Name.ToLower().Contains("bob").
                    If currentFilter.Method = MethodName.None Then
                        If .UseToString Then
                            wherePhrase &= ".ToString()"
                        End If
                        If .IsGUID Then
                            wherePhrase &= "=Guid(""" & currentFilter.Value & """)"
                        Else
                            If .CaseSensitive Then
                                wherePhrase &= "==""" & currentFilter.Value & """"
                            Else
                                wherePhrase &= ".ToLower()==""" & currentFilter.Value.ToLower & """"
                            End If
                        End If
                    Else
                        If .CaseSensitive Then
                            wherePhrase &= "." & currentFilter.Method.ToString & "(""" & currentFilter.Value & """)"
                        Else
                            wherePhrase &= ".ToLower()." & currentFilter.Method.ToString & "(""" & currentFilter.Value.ToLower & """)"
                        End If
                    End If
                End With
            Next

            ' The whole clause is percent-encoded once, so quotes, spaces and operators pass as
            ' query text; for example, Status=="PAID" becomes Status%3D%3D%22PAID%22.
            uriString += "?where=" + Uri.EscapeDataString(wherePhrase)
        End If

        ' Complete the order
        If Not String.IsNullOrEmpty(Me._OrderBy) Then
            ' Uses & when a where clause has already started the query, otherwise starts it with
            ' ?.
            uriString &= IIf(uriString.Contains("?"), "&", "?").ToString() ' join with ? or &
            uriString &= "order=" & Me._OrderBy
        End If

        Return uriString
    End Function

    Public Function CreateUri() As Uri
        ' New Uri throws a UriFormatException if the built string is not a valid absolute URI.
        Return New Uri(BuildStatement)
    End Function

    Public Overrides Function ToString() As String
        Return BuildStatement
    End Function

    ''' <summary>
    ''' Builds an unfiltered or single-record URL through the two-argument constructor, so endpoint
    ''' aliases are not applied.
    ''' </summary>
    Public Overloads Shared Function CreateString(ByVal endPoint As String, Optional ByVal ItemID As String = "") As String
        Dim param As New XeroURLBuilder(endPoint, ItemID)

        Return param.ToString
    End Function

End Class
