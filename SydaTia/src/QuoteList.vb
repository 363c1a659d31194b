' Holds quotes parsed from a response document as a bindable list whose visible contents can be
' narrowed by status and sorted by property. Loading appends parsed quotes both to the visible
' list and to a master copy. The status filter and ClearAllFilter rebuild the visible list from
' that master copy, so anything added to or removed from the visible list directly is lost on the
' next rebuild. Sorting reorders only the visible list through a reflection-based comparer, and
' the master copy keeps load order.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml

Public Class QuoteList

    Inherits System.Collections.Generic.List(Of XeroQuote)
    Implements System.ComponentModel.IBindingList
    Private quotes As XmlDocument
    ''' <summary>
    ''' Master copy of every loaded quote in load order; filters read from it and never change it.
    ''' </summary>
    Dim unfilteredList As New List(Of XeroQuote)
    Private _StatusFilter As XeroQuoteStatusCode
    Private _IsSorted As Boolean = False
    Private _SortDirection As ListSortDirection
    Private _SortProperty As PropertyDescriptor

    Public Sub New()
    End Sub
    Public Sub New(xml As XmlDocument)
        LoadXml(xml)
    End Sub

    ''' <summary>
    ''' Each call appends to what is already loaded rather than replacing it, and any failure is
    ''' rethrown wrapped, with the original exception kept as the inner exception.
    ''' </summary>
    Public Sub LoadXml(xml As XmlDocument)
        quotes = xml
        Try
            ' Index where this batch starts, so only the quotes added by this call are copied to
            ' the master list.
            Dim first As Integer = MyBase.Count
            For Each xn As XmlNode In xml.SelectNodes("Response/Quotes/Quote")
                Me.Add(New XeroQuote(xn))
            Next
            ' The master copy takes the new quotes only after every quote node has been parsed.
            unfilteredList.AddRange(Me.GetRange(first, MyBase.Count - first))
        Catch ex As Exception
            Throw New Exception("Error occured while loading Quotes", ex)
        End Try
    End Sub

    Public Property StatusFilter As XeroQuoteStatusCode
        Get
            Return _StatusFilter
        End Get
        Set(value As XeroQuoteStatusCode)
            ' Rebuilds the visible list from the master copy, keeping only exact status matches in
            ' load order, so the order left by an earlier sort is discarded.
            _StatusFilter = value
            Me.Clear()
            For Each ln In unfilteredList
                If ln.Status = value Then
                    Me.Add(ln)
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' Restores every loaded quote to the visible list in load order.
    ''' </summary>
    Public Sub ClearAllFilter()
        Me.Clear()
        Me.AddRange(unfilteredList)
    End Sub
    Public ReadOnly Property IsFiltered As Boolean
        Get
            ' Judged by size alone: with five quotes, a Draft filter matching three gives 3 versus
            ' 5 and reports True, but a filter matching all five reports False.
            Return MyBase.Count <> unfilteredList.Count
        End Get
    End Property
    Public ReadOnly Property CountAll As Integer
        Get
            Return unfilteredList.Count
        End Get
    End Property

    ''' <summary>
    ''' Counts matches in the master copy, so the result ignores whatever filter is currently
    ''' applied.
    ''' </summary>
    Public ReadOnly Property Count(StatusCode As XeroQuoteStatusCode) As Integer
        Get
            Dim c = 0
            For Each ln In unfilteredList
                If ln.Status = StatusCode Then
                    c += 1
                End If
            Next
            Return c
        End Get
    End Property

    ''' <summary>
    ''' Any status other than Draft or Accepted gives an empty string.
    ''' </summary>
    Public Shared Function StatusFriendlyName(status As XeroQuoteStatusCode) As String
        Select Case status
            Case XeroQuoteStatusCode.Draft
                Return "Draft"
            Case XeroQuoteStatusCode.Accepted
                Return "Accepted"
        End Select
        Return String.Empty
    End Function

#Region "IBindingList Members"


    Public Sub AddIndex([property] As PropertyDescriptor) Implements IBindingList.AddIndex

    End Sub

    Public Function AddNew() As Object Implements IBindingList.AddNew
        Return Nothing
    End Function

    Public ReadOnly Property AllowEdit As Boolean Implements IBindingList.AllowEdit
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowNew As Boolean Implements IBindingList.AllowNew
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowRemove As Boolean Implements IBindingList.AllowRemove
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Remembers the property and direction for SortProperty and SortDirection, then reorders the
    ''' visible list in place; List.Sort is not stable, so quotes with equal keys may change places.
    ''' </summary>
    Public Sub ApplySort([property] As PropertyDescriptor, direction As ListSortDirection) Implements IBindingList.ApplySort
        _SortProperty = [property]
        _SortDirection = direction

        Me.Sort(New XeroQuoteComparer([property], direction))
        _IsSorted = True

    End Sub

    Public Function Find([property] As PropertyDescriptor, key As Object) As Integer Implements IBindingList.Find

        Return 0

    End Function

    Public ReadOnly Property IsSorted As Boolean Implements IBindingList.IsSorted
        Get
            Return _IsSorted
        End Get
    End Property

    Public Event ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged

    Public Sub RemoveIndex([property] As PropertyDescriptor) Implements IBindingList.RemoveIndex

    End Sub

    Public Sub RemoveSort() Implements IBindingList.RemoveSort

    End Sub

    Public ReadOnly Property SortDirection As ListSortDirection Implements IBindingList.SortDirection
        Get
            Return _SortDirection
        End Get
    End Property

    Public ReadOnly Property SortProperty As PropertyDescriptor Implements IBindingList.SortProperty
        Get
            Return _SortProperty
        End Get
    End Property

    Public ReadOnly Property SupportsChangeNotification As Boolean Implements IBindingList.SupportsChangeNotification
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsSearching As Boolean Implements IBindingList.SupportsSearching
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsSorting As Boolean Implements IBindingList.SupportsSorting
        Get
            Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Compares two quotes by one property found through reflection, taking its name from the
    ''' descriptor when one is given and from PropertyName otherwise.
    ''' </summary>
    Public Class XeroQuoteComparer
        Implements System.Collections.Generic.IComparer(Of XeroQuote)
        Public PropertySort As PropertyDescriptor
        Public PropertyName As String
        Public Direction As ListSortDirection
        Public Sub New(propertySort As PropertyDescriptor, direction As ListSortDirection)
            Me.PropertySort = propertySort
            Me.Direction = direction
        End Sub
        Public Sub New(propertyName As String, direction As ListSortDirection)
            Me.PropertyName = propertyName
            Me.Direction = direction
        End Sub
        Public Function Compare(x As XeroQuote, y As XeroQuote) As Integer Implements IComparer(Of XeroQuote).Compare

            ' The property is looked up by name on every comparison.
            Dim pInfo As PropertyInfo
            If PropertySort IsNot Nothing Then
                pInfo = GetType(XeroQuote).GetProperty(PropertySort.Name)
            Else
                pInfo = GetType(XeroQuote).GetProperty(PropertyName)
            End If
            Dim v1, v2 As Object
            ' Descending order swaps the two values instead of negating the result, so every
            ' branch below compares v1 against v2 in the same way.
            If Direction = ListSortDirection.Ascending Then
                v1 = pInfo.GetValue(x, Nothing)
                v2 = pInfo.GetValue(y, Nothing)
            Else
                v2 = pInfo.GetValue(x, Nothing)
                v1 = pInfo.GetValue(y, Nothing)
            End If

            If pInfo.PropertyType.Name = "DateTime" Then
                Return CDate(v1).CompareTo(CDate(v2))
            Else
                ' Missing values become empty strings, which sort first as text and count as zero
                ' as amounts.
                If v1 Is Nothing Then v1 = String.Empty
                If v2 Is Nothing Then v2 = String.Empty
                ' Properties whose name contains amount or total, in any case, compare as
                ' decimals, so 100.5 ranks above 20, where text comparison would put "100.5"
                ' first; text that fails to parse counts as 0.
                If pInfo.Name.ToLower.Contains("amount") Or pInfo.Name.ToLower.Contains("total") Then
                    Dim amt1, amt2 As Decimal
                    amt1 = 0D
                    Decimal.TryParse(CStr(v1), amt1)
                    amt2 = 0D
                    Decimal.TryParse(CStr(v2), amt2)
                    Return amt1.CompareTo(amt2)
                End If

                ' Everything else compares as text under the current culture's rules.
                Return String.Compare(CStr(v1), CStr(v2))

            End If
        End Function

    End Class

End Class
