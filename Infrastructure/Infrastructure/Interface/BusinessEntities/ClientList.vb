Imports System.ComponentModel
Imports System.Reflection

Namespace Infrastructure.Interface.BusinessEntities

    ''' <summary>
    ''' A list of business entities that can be searched by property values and sorted by a
    ''' property name.
    ''' </summary>
    Public Class ClientList(Of T)
        Inherits List(Of T)

        Public Sub New()
        End Sub

        ''' <summary>A list holding the items of the given collection.</summary>
        Public Sub New(ByVal collection As IEnumerable(Of T))
            MyBase.New(collection)
        End Sub

#Region "Searching"

        ''' <summary>
        ''' The first item whose properties named by the keys of LookupKey hold the values given
        ''' for them, or Nothing.
        ''' </summary>
        Public Function FindFirstInTheList(ByVal LookupKey As Hashtable) As T
            Return Me.FirstOrDefault(Function(item) Matches(item, LookupKey))
        End Function

        ''' <summary>
        ''' Puts the first item matching LookupKey into ObjectFound (Nothing when there is none)
        ''' and returns whether one was found.
        ''' </summary>
        Public Function FindFirstInTheList(ByVal LookupKey As Hashtable, ByRef ObjectFound As T) As Boolean
            ObjectFound = FindFirstInTheList(LookupKey)
            Return ObjectFound IsNot Nothing
        End Function

        ''' <summary>
        ''' Replaces ListFound with a new list of every item matching LookupKey, in list order.
        ''' </summary>
        Public Sub FindIntheList(ByVal LookupKey As Hashtable, ByRef ListFound As ClientList(Of T))
            ListFound = New ClientList(Of T)(Me.Where(Function(item) Matches(item, LookupKey)))
        End Sub

        Private Shared Function Matches(ByVal item As T, ByVal lookupKey As Hashtable) As Boolean
            For Each key As DictionaryEntry In lookupKey
                If Not Object.Equals(ValueOf(item, CStr(key.Key)), key.Value) Then Return False
            Next
            Return True
        End Function

#End Region

#Region "Sorting"

        ''' <summary>
        ''' Sorts the list by the value of the named property. Items with equal values keep
        ''' their order, so sorting by a minor key and then by a major key orders by both.
        ''' </summary>
        Public Sub SortList(ByVal propertyName As String, ByVal direction As ListSortDirection)
            Dim sorted As List(Of T)
            If direction = ListSortDirection.Ascending Then
                sorted = Me.OrderBy(Function(item) ValueOf(item, propertyName)).ToList()
            Else
                sorted = Me.OrderByDescending(Function(item) ValueOf(item, propertyName)).ToList()
            End If
            Clear()
            AddRange(sorted)
        End Sub

#End Region

        Private Shared Function ValueOf(ByVal item As T, ByVal propertyName As String) As Object
            Return item.GetType().GetProperty(propertyName, BindingFlags.Public Or BindingFlags.Instance).GetValue(item, Nothing)
        End Function

    End Class

End Namespace
