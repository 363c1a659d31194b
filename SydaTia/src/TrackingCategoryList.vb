' Holds the tracking categories parsed from an XML response and exposes them to data binding
' through IBindingList, where sorting is the only feature it supports. LoadXml turns each
' TrackingCategory element into a XeroTrackingCategory and records when the load happened. Lookups
' go by name through Find or by ID through the string indexer, which Contains reuses. ApplySort
' stores the chosen property and direction, then sorts the list in place with the nested comparer,
' which reads the property by reflection.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml

Public Class TrackingCategoryList
    Inherits List(Of XeroTrackingCategory)
    Implements IBindingList

#Region " PrivateMembers"
    ' ReSharper disable once InconsistentNaming
    Private _LoadedAt As Date
    ''' <summary>
    ''' Sort state reported back to binding clients. Only ApplySort sets it, and it is never reset
    ''' because RemoveSort is empty.
    ''' </summary>
    Private _IsSorted As Boolean = False
    Private _SortDirection As ListSortDirection
    Private _SortProperty As PropertyDescriptor
#End Region

    Public Sub New()
    End Sub

#Region " Constructor"
    Public Sub New(xml As XmlDocument)
        LoadXml(xml)
    End Sub
#End Region

    ''' <summary>
    ''' Loads the list from xml. The categories found are added to the list.
    ''' </summary>
    Public Sub LoadXml(xml As XmlDocument)
        ' Loading appends without clearing, so a second load duplicates categories. An error stops
        ' the loop and is rethrown. Categories added before it are kept, and LoadedAt is already
        ' updated.
        Try
            _LoadedAt = DateTime.Now
            ' The path is relative to the document root, so the categories must sit under
            ' Response/TrackingCategories. A document with another root adds nothing and raises no
            ' error.
            For Each xn As XmlNode In xml.SelectNodes("Response/TrackingCategories/TrackingCategory")
                Add(New XeroTrackingCategory(xn))
            Next
        Catch ex As Exception
            ' Something went wrong, but at least we have access to the old list
            Throw
        End Try
    End Sub

#Region " Methods "
    ''' <summary>
    ''' Shadows List.Find with a lookup by name. It returns the first category in list order whose
    ''' Name equals the argument, or Nothing when none matches.
    ''' </summary>
    Public Shadows Function Find(name As String) As XeroTrackingCategory
        For Each ct In Me
            If ct.Name = name Then Return ct
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Linear scan by ID using String.Equals, which is ordinal and case-sensitive. It stops at the
    ''' first match, so with duplicate IDs (for example after loading twice) the earlier category
    ''' wins. It returns Nothing when the ID is absent.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(trackingCategoryID As String) As XeroTrackingCategory
        Get
            Dim ret As XeroTrackingCategory = Nothing
            For Each ct In Me
                If ct.TrackingCategoryID.Equals(trackingCategoryID) Then
                    ret = ct
                    Exit For
                End If
            Next
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Relies on the indexer returning Nothing for a missing ID, so this is True only when some
    ''' category has exactly this ID.
    ''' </summary>
    Shadows Function Contains(trackingCategoryID As String) As Boolean
        Return Me(trackingCategoryID) IsNot Nothing
    End Function

    ReadOnly Property LoadedAt As Date
        Get
            Return _LoadedAt
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Orders categories by one property that is read through reflection. Either a
    ''' PropertyDescriptor or a plain property name selects it, and the descriptor takes precedence
    ''' when both are set.
    ''' </summary>
    Public Class TrackingCategoryComparer : Implements IComparer(Of XeroTrackingCategory)
        Public PropertySort As PropertyDescriptor
        Public PropertyName As String
        Public Direction As ListSortDirection

        Public Sub New(ByVal propertySort As PropertyDescriptor,
ByVal direction As ListSortDirection)
            Me.PropertySort = propertySort
            Me.Direction = direction
        End Sub
        Public Sub New(propertyName As String, direction As ListSortDirection)
            Me.PropertyName = propertyName
            Me.Direction = direction
        End Sub


        Public Function Compare(ByVal x As XeroTrackingCategory,
                               ByVal y As XeroTrackingCategory) As Integer _
            Implements IComparer(Of XeroTrackingCategory).Compare
            Dim pi As PropertyInfo
            If PropertySort IsNot Nothing Then
                pi = GetType(XeroTrackingCategory).GetProperty(PropertySort.Name)
            Else
                pi = GetType(XeroTrackingCategory).GetProperty(PropertyName)
            End If
            Dim xValue, yValue As Object
            ' Descending order is produced by swapping the two values, so the ascending
            ' comparisons below yield the reversed order.
            If Direction = ListSortDirection.Ascending Then
                xValue = pi.GetValue(x, Nothing)
                yValue = pi.GetValue(y, Nothing)
            Else
                yValue = pi.GetValue(x, Nothing)
                xValue = pi.GetValue(y, Nothing)
            End If

            ' DateTime properties compare chronologically. Every other type is compared as text,
            ' with Nothing treated as an empty string, so blank values come first in ascending
            ' order. For example, names "b", Nothing and "a" sort as Nothing, "a", "b", and
            ' numeric text sorts by characters, so "10" comes before "9".
            If pi.PropertyType.Name = "DateTime" Then
                Return Date.Compare(xValue, yValue)
            Else
                If xValue Is Nothing Then xValue = String.Empty
                If yValue Is Nothing Then yValue = String.Empty
                Return String.Compare(xValue, yValue)
            End If
        End Function
    End Class

#Region " IBindingList Implementation "

    Public Sub AddIndex([property] As PropertyDescriptor) Implements IBindingList.AddIndex
    End Sub

    ''' <summary>
    ''' Returns Nothing, which matches AllowNew reporting False.
    ''' </summary>
    Public Function AddNew() As Object Implements IBindingList.AddNew
        Return Nothing
    End Function

    Public ReadOnly Property AllowEdit As Boolean _
        Implements IBindingList.AllowEdit
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowNew As Boolean _
        Implements IBindingList.AllowNew
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowRemove As Boolean _
        Implements IBindingList.AllowRemove
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The sort reorders the list itself, and List.Sort is not stable. Categories with equal values
    ''' may therefore change their relative order between sorts.
    ''' </summary>
    Sub ApplySort(
        [property] As PropertyDescriptor,
        direction As ListSortDirection) _
        Implements IBindingList.ApplySort

        ' Set these first in case they are needed by the overwritten Sort() event
        _SortProperty = [property]
        _SortDirection = direction

        ' Sort the list
        Sort(New TrackingCategoryComparer([property], direction))
        _IsSorted = True
    End Sub

    ''' <summary>
    ''' Implements IBindingList.Find. Nothing converts to 0 as an Integer, so this returns index 0
    ''' for any property and key, while SupportsSearching reports False.
    ''' </summary>
    Public Shadows Function Find([property] As PropertyDescriptor, key As Object) As Integer Implements IBindingList.Find
        Return Nothing
    End Function

    Public ReadOnly Property IsSorted As Boolean _
        Implements IBindingList.IsSorted
        Get
            Return _IsSorted
        End Get
    End Property

    ''' <summary>
    ''' SupportsChangeNotification reports False, and nothing in this class raises the event.
    ''' </summary>
    Public Event ListChanged As ListChangedEventHandler _
        Implements IBindingList.ListChanged

    Public Sub RemoveIndex([property] As PropertyDescriptor) Implements IBindingList.RemoveIndex
    End Sub

    Sub RemoveSort() _
        Implements IBindingList.RemoveSort
    End Sub

    Public ReadOnly Property SortDirection _
    As ListSortDirection _
        Implements IBindingList.SortDirection

        Get
            Return _SortDirection
        End Get
    End Property

    Public ReadOnly Property SortProperty As PropertyDescriptor _
        Implements IBindingList.SortProperty
        Get
            Return _SortProperty
        End Get
    End Property

    Public ReadOnly Property SupportsChangeNotification As Boolean _
        Implements IBindingList.SupportsChangeNotification
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsSearching As Boolean _
        Implements IBindingList.SupportsSearching
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsSorting As Boolean _
        Implements IBindingList.SupportsSorting
        Get
            Return True
        End Get
    End Property

#End Region

End Class
