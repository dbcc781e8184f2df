' Collects the distinct values that a value provider gives for a sequence, or groups the items by
' those values, keeping the result in sorted order with duplicates merged. Each item is first
' tested by an optional filter node, then asked for its value. That value is placed by binary
' search in a sorted list. The instance members store a provider and a filter and pass them to the
' shared functions.
Imports System.Runtime.InteropServices

Namespace Filtering
''' <summary>
''' Marks the class as visible to COM under a fixed class identifier.
''' </summary>
<Guid("763FEEE4-3653-4712-A750-E0DCFBC335B6"), ComVisible(True)> _
Public Class FilterDistinct
   Implements IFilterDistinct
   '######################################################################################################################################
   Public Shared Function GetValues(ByVal items As IEnumerable, ByVal distinctValueProvider As IItemValueProvider) As ICollection
      ' Uses no filter and the default comparer, so every item is used and values are ordered by
      ' their own IComparable.
      Return GetValues(items, Nothing, distinctValueProvider, Nothing)
   End Function

   Public Shared Function GetValues(ByVal items As IEnumerable, ByVal itemFilter As FilterNodeBase, ByVal distinctValueProvider As IItemValueProvider) As ICollection
      Return GetValues(items, itemFilter, distinctValueProvider, Nothing)
   End Function

   ''' <summary>
   ''' Without a provider, NotSupportedException is raised. The comparer, or the default one when
   ''' Nothing, must order all values consistently for the binary search to work. Example with 5, 2,
   ''' 5, 7: 5 is missing at -1 and goes to index 0. Then 2 is missing at -1 and goes to index 0,
   ''' giving 2, 5. The second 5 is found at index 1 and skipped. Finally 7 is missing at -3 and
   ''' goes to index 2.
   ''' </summary>
   Public Shared Function GetValues(ByVal items As IEnumerable, ByVal itemFilter As FilterNodeBase, ByVal distinctValueProvider As IItemValueProvider, ByVal valueComparer As IComparer) As ICollection
      If distinctValueProvider Is Nothing Then Throw New NotSupportedException

      'initialize list to accumulate distinct items
      Dim groups As New ArrayList()

      Dim item As Object
      Dim itemValue As Object
      Dim idx As Int32

      'iterate through items
      For Each item In items
         ' Any exception from the filter, the provider or the comparison drops only that item, and
         ' the loop goes on.
         Try
            'check that item qualifies
            If itemFilter Is Nothing OrElse itemFilter.Validate(item) Then
               'get item's value
               itemValue = distinctValueProvider.GetValue(item)

               ' Items whose value is Nothing are left out of the result.
               If Not itemValue Is Nothing Then
                  idx = groups.BinarySearch(itemValue, valueComparer)
                  If idx < 0 Then
                     'value not located in current list, so insert value
                     idx = Not idx    'complement idx to get index of next greater item

                     ' Inserting at the complement keeps the list sorted, which the next
                     ' BinarySearch depends on.
                     groups.Insert(idx, itemValue)
                  End If
               End If
            End If
         Catch Ex As Exception
         End Try
      Next

      Return groups
   End Function


   '######################################################################################################################################
   Public Shared Function GetGroups(ByVal items As IEnumerable, ByVal distinctValueProvider As IItemValueProvider) As ICollection
      Return GetGroups(items, Nothing, distinctValueProvider, Nothing)
   End Function

   Public Shared Function GetGroups(ByVal items As IEnumerable, ByVal itemFilter As FilterNodeBase, ByVal distinctValueProvider As IItemValueProvider) As ICollection
      Return GetGroups(items, itemFilter, distinctValueProvider, Nothing)
   End Function

   ''' <summary>
   ''' Keeps two parallel lists with the same indexes. The values list is searched, while groups
   ''' holds one DistinctItemGroup per value and is what is returned, sorted by value.
   ''' </summary>
   Public Shared Function GetGroups(ByVal items As IEnumerable, ByVal itemFilter As FilterNodeBase, ByVal distinctValueProvider As IItemValueProvider, ByVal valueComparer As IComparer) As ICollection
      If distinctValueProvider Is Nothing Then Throw New NotSupportedException

      'initialize lists to accumulate distinct values and groups
      Dim values As New ArrayList()
      Dim groups As New ArrayList()

      Dim item As Object
      Dim itemValue As Object
      Dim idx As Int32
      Dim currGroup As DistinctItemGroup

      'iterate through items
      For Each item In items
         Try
            'check that item qualifies
            If itemFilter Is Nothing OrElse itemFilter.Validate(item) Then
               'get item's value
               itemValue = distinctValueProvider.GetValue(item)

               If Not itemValue Is Nothing Then
                  'search for value and get group for search value
                  idx = values.BinarySearch(itemValue, valueComparer)
                  If idx < 0 Then
                     'value not located in current list, so insert value
                     idx = Not idx    'complement idx to get index of next greater item

                     'initialize retrived object
                     currGroup = New DistinctItemGroup(itemValue)

                     ' Both lists get the insert at the same index, so a later hit in values at
                     ' idx finds its group at idx in groups.
                     groups.Insert(idx, currGroup)
                     values.Insert(idx, itemValue)
                  Else
                     ' For a value already seen, its group sits at the same index as the value.
                     currGroup = DirectCast(groups(idx), DistinctItemGroup)
                  End If

                  'add item to group
                  If Not currGroup Is Nothing Then currGroup.Add(item)
               End If
            End If
         Catch Ex As Exception
         End Try
      Next

      ' Only the groups list is returned; values served as the search key list.
      Return groups
   End Function


   '######################################################################################################################################
   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub New(ByVal distinctValueProvider As IItemValueProvider)
      MyBase.New()
      mDistinctValueProvider = distinctValueProvider
   End Sub

   Public Sub New(ByVal itemFilter As FilterNodeBase)
      MyBase.New()
      mItemFilter = itemFilter
   End Sub

   Public Sub New(ByVal distinctValueProvider As IItemValueProvider, ByVal itemFilter As FilterNodeBase)
      MyBase.New()
      mDistinctValueProvider = distinctValueProvider
      mItemFilter = itemFilter
   End Sub


   '######################################################################################################################################
   Private mDistinctValueProvider As IItemValueProvider
   Public Property DistinctValueProvider() As IItemValueProvider Implements IFilterDistinct.DistinctValueProvider
      Get
         Return mDistinctValueProvider
      End Get
      Set(ByVal value As IItemValueProvider)
         mDistinctValueProvider = value
      End Set
   End Property


   Private mItemFilter As FilterNodeBase
   Public Property itemFilter() As FilterNodeBase Implements IFilterDistinct.ItemFilter
      Get
         Return mItemFilter
      End Get
      Set(ByVal value As FilterNodeBase)
         mItemFilter = value
      End Set
   End Property


   ''' <summary>
   ''' Passes the stored filter and provider on. If no provider was set, the shared function raises
   ''' NotSupportedException.
   ''' </summary>
   Public Function GetValues(ByVal items As ICollection, ByVal valueComparer As IComparer) As ICollection Implements IFilterDistinct.GetValues
      Return GetValues(items, mItemFilter, mDistinctValueProvider, valueComparer)
   End Function

   ''' <summary>
   ''' Works like GetValues but returns the groups of items instead of the values.
   ''' </summary>
   Public Function GetGroups(ByVal items As System.Collections.IEnumerable, ByVal valueComparer As System.Collections.IComparer) As System.Collections.ICollection Implements IFilterDistinct.GetGroups
      Return GetGroups(items, mItemFilter, mDistinctValueProvider, valueComparer)
   End Function

End Class
End Namespace
