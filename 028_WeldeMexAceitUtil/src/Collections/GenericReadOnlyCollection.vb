' A typed list kept in an ArrayList that can run in sorted mode. In that mode a comparer, or the
' elements' own IComparable after Sort(Nothing), places each added item by binary search. Key
' lookups fall back to linear scans when that order cannot be used. The change operations are
' protected, so subclasses expose them; adds and removes normally pass through the overridable
' QueryAdding/QueryRemoving gates before the list changes and report through
' NotifyAdded/NotifyRemoved afterwards. RaisesErrors chooses whether bad indexes, null items,
' missing keys and duplicates throw or quietly give Nothing or a negative value. Positional insert
' and move switch sorted mode off.
Option Compare Text

Imports SysColl = System.Collections
Imports SysGen = System.Collections.Generic
Imports System.ComponentModel

Namespace Collections
   Public Class GenericReadOnlyCollection(Of T)
      Implements SysColl.ICollection
      Implements SysGen.IEnumerable(Of T)

      ''' <summary>
      ''' Raised after each Sort call, once the new comparer and the sorted flag are in place.
      ''' </summary>
      Public Event Sorted(sender As Object, e As EventArgs)


      ''' <summary>
      ''' Holds items as Object, so reads cast them back to T.
      ''' </summary>
      Private mInnerList As New SysColl.ArrayList
      ''' <summary>
      ''' Defines sorted order; Nothing together with mIsSorted True means the elements' own
      ''' IComparable order, as left by Sort(Nothing).
      ''' </summary>
      Private mComparer As SysColl.IComparer
      ''' <summary>
      ''' True while the list is known to be in mComparer order; SortedAdd and the binary-search
      ''' path of Find rely on it.
      ''' </summary>
      Private mIsSorted As Boolean
      ''' <summary>
      ''' Off by default, so bad indexes, nulls, missing keys and duplicates give Nothing or
      ''' negative results instead of exceptions.
      ''' </summary>
      Private mRaisesErrors As Boolean = False
      ''' <summary>
      ''' Only consulted in sorted mode; unsorted appends never check for duplicates.
      ''' </summary>
      Private mAllowsDuplicates As Boolean = False
      Private mOwner As Object
      Public Sub New()
      End Sub
      Public Sub New(ByVal owner As Object)
         Me.New(owner, DirectCast(Nothing, SysColl.IComparer))
      End Sub
      Public Sub New(ByVal comparer As SysColl.IComparer)
         Me.New(Nothing, comparer)
      End Sub
      ''' <summary>
      ''' Supplying a comparer puts the collection in sorted mode from the start, so later adds are
      ''' placed by binary search.
      ''' </summary>
      Public Sub New(ByVal owner As Object, ByVal comparer As SysColl.IComparer)
         mOwner = owner
         mComparer = comparer
         mIsSorted = (comparer IsNot Nothing)
      End Sub
      ''' <summary>
      ''' The cast routes the array to the IEnumerable overload, so each item goes through
      ''' QueryAdding and SortedAdd; these constructors set no comparer, so the collection starts
      ''' unsorted.
      ''' </summary>
      Public Sub New(ByVal ParamArray items() As T)
         Me.New(Nothing, DirectCast(items, SysColl.IEnumerable))
      End Sub
      Public Sub New(ByVal owner As Object, ByVal ParamArray items() As T)
         Me.New(owner, DirectCast(items, SysColl.IEnumerable))
      End Sub
      Public Sub New(ByVal items As SysColl.IEnumerable)
         Me._AddRange(items)
      End Sub
      Public Sub New(ByVal owner As Object, ByVal items As SysColl.IEnumerable)
         mOwner = owner
         Me._AddRange(items)
      End Sub

      Public Overridable ReadOnly Property Count() As Integer Implements SysColl.ICollection.Count
         Get
            Return mInnerList.Count
         End Get
      End Property
      Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As T
         Get
            ' An out-of-range read returns Nothing, the default of T, unless RaisesErrors is set.
            If (0 <= index) AndAlso (index < mInnerList.Count) Then
               Return CType(mInnerList.Item(index), T)
            ElseIf mRaisesErrors Then
               Throw New ArgumentOutOfRangeException("index", index, String.Format("index must be between 0 and {0}", mInnerList.Count - 1))
            End If
            Return Nothing
         End Get
      End Property
      Default Public Overridable ReadOnly Property Item(ByVal key As String) As T
         Get
            ' Find is called without a comparer, and its binary-search path needs the key to be a
            ' T, so for a String key this is a linear scan using each element's IComparable; any
            ' negative result counts as missing.
            Dim idx As Integer = Me.Find(key)
            If idx >= 0 Then
               Return Me.Item(idx)
            ElseIf RaisesErrors Then
               Throw New Util.Collections.KeyNotFoundException("key", key, idx)
            End If
            Return Nothing
         End Get
      End Property
      Public ReadOnly Property IsSorted() As Boolean
         Get
            Return mIsSorted
         End Get
      End Property
      Public Property RaisesErrors() As Boolean
         Get
            Return mRaisesErrors
         End Get
         Set(ByVal Value As Boolean)
            mRaisesErrors = Value
         End Set
      End Property
      Public Property AllowsDuplicates() As Boolean
         Get
            Return mAllowsDuplicates
         End Get
         Set(ByVal value As Boolean)
            mAllowsDuplicates = value
         End Set
      End Property
      Public ReadOnly Property Owner() As Object
         Get
            Return mOwner
         End Get
      End Property

      Public Function ToArray() As T()
         Return DirectCast(mInnerList.ToArray(GetType(T)), T())
      End Function
      Public Function ToList() As SysGen.List(Of T)
         Return Me.ToList(Of T)()
      End Function
      ''' <summary>
      ''' Keeps only items whose runtime type is D, in list order; items that are other subtypes of
      ''' T are skipped rather than failing the cast.
      ''' </summary>
      Public Function ToList(Of D As T)() As SysGen.List(Of D)
         Dim list As New SysGen.List(Of D)
         For Each item As T In mInnerList
            If GetType(D).IsInstanceOfType(item) Then
               list.Add(CType(item, D))
            End If
         Next
         Return list
      End Function

      ''' <summary>
      ''' Contains and IndexOf use ArrayList equality (Equals), not the sorting comparer, so they
      ''' scan linearly even in sorted mode.
      ''' </summary>
      Public Function Contains(ByVal item As T) As Boolean
         Return mInnerList.Contains(item)
      End Function
      Public Overridable Function IndexOf(ByVal item As T) As Integer
         Return mInnerList.IndexOf(item)
      End Function
      Public Overridable Function IndexOf(ByVal item As T, ByVal startIndex As Integer) As Integer
         Return mInnerList.IndexOf(item, startIndex)
      End Function
      Public Overridable Function IndexOf(ByVal item As T, ByVal startIndex As Integer, ByVal count As Integer) As Integer
         Return mInnerList.IndexOf(item, startIndex, count)
      End Function

      Public Function Find(ByVal value As Object) As Integer
         Return Me.Find(value, 0, Nothing)
      End Function
      Public Function Find(ByVal value As Object, ByVal start As Integer) As Integer
         Return Me.Find(value, start, Nothing)
      End Function
      ''' <summary>
      ''' Returns the first position at or after start whose element compares equal to value. An
      ''' empty list returns -1 without checking start; otherwise start must lie in 0..Count-1. A
      ''' caller-supplied comparer is called as Compare(element, value); without one, elements that
      ''' are not IComparable are skipped.
      ''' </summary>
      Public Function Find(ByVal value As Object, ByVal start As Integer, ByVal comparer As SysColl.IComparer) As Integer
         If mInnerList.Count = 0 Then Return -1
         If (start < 0) OrElse (start >= mInnerList.Count) Then Throw New ArgumentOutOfRangeException()
         ' comparer Is mComparer is reference equality, so only the comparer given to Sort or the
         ' constructor (or Nothing on both sides) enables binary search; a miss there returns the
         ' complement of the insertion point.
         If (mIsSorted) AndAlso (comparer Is mComparer) AndAlso (TypeOf value Is T) Then
            Return mInnerList.BinarySearch(start, mInnerList.Count - start, CType(value, T), mComparer)
         Else
            If comparer IsNot Nothing Then
               For i As Integer = start To mInnerList.Count - 1
                  If comparer.Compare(mInnerList.Item(i), value) = 0 Then Return i
               Next
            End If
            If comparer Is Nothing Then
               For i As Integer = start To mInnerList.Count - 1
                  Dim item As Object = mInnerList.Item(i)
                  If (TypeOf item Is IComparable) AndAlso (DirectCast(item, IComparable).CompareTo(value) = 0) Then Return i
               Next
            End If
            ' A linear miss returns the complement of Count, so the result is always negative:
            ' Count 3 gives -4.
            Return Not mInnerList.Count
         End If
      End Function
      Public Sub Sort()
         Me.Sort(Nothing)
      End Sub
      ''' <summary>
      ''' The flags are cleared before sorting, so if the comparer throws partway the list is not
      ''' left marked as sorted. A Nothing comparer sorts by the elements' IComparable.
      ''' </summary>
      Public Sub Sort(ByVal comparer As SysColl.IComparer)
         mIsSorted = False
         mComparer = Nothing
         mInnerList.Sort(comparer)
         mComparer = comparer
         mIsSorted = True
         RaiseEvent Sorted(Me, New EventArgs)
      End Sub

      ''' <summary>
      ''' Returns the new position, or a negative value when QueryAdding rejects the item
      ''' (complement of Count) or a disallowed duplicate is found (complement of its index);
      ''' listeners are notified only on success.
      ''' </summary>
      Protected Overridable Function _Add(ByVal item As T) As Integer
         If QueryAdding(item) Then
            Dim index As Integer = SortedAdd(item)
            If index >= 0 Then Me.NotifyAdded(index, New T() {item})
            Return index
         Else
            Return Not mInnerList.Count
         End If
      End Function
      ''' <summary>
      ''' A Nothing array throws only when RaisesErrors is set; otherwise it is ignored.
      ''' </summary>
      Protected Sub _AddRange(ByVal ParamArray items() As T)
         If items IsNot Nothing Then
            Me._AddRange(DirectCast(items, SysColl.IEnumerable))
         ElseIf mRaisesErrors Then
            If items Is Nothing Then Throw New ArgumentNullException("items")
         End If
      End Sub
      ''' <summary>
      ''' Adds items one at a time, silently skipping anything not of type T and anything
      ''' QueryAdding or the duplicate rule rejects, then sends one NotifyAdded for the batch. The
      ''' index reported is the lowest insertion position seen: with Count 5 and items landing at 3
      ''' and then 1, it is 1. In sorted mode the added items need not be contiguous from there. If
      ''' nothing is added, NotifyAdded still runs with index Count and an empty array.
      ''' </summary>
      Protected Overridable Sub _AddRange(ByVal items As SysColl.IEnumerable)
         If items IsNot Nothing Then
            Dim added As New SysGen.List(Of T)
            Dim index As Integer = Me.Count
            For Each item As Object In items
               If GetType(T).IsInstanceOfType(item) Then
                  Dim value As T = CType(item, T)
                  If QueryAdding(value) Then
                     Dim newIndex As Integer = SortedAdd(value)
                     If newIndex >= 0 Then
                        If index > newIndex Then index = newIndex
                        added.Add(value)
                     End If
                  End If
               End If
            Next
            Me.NotifyAdded(index, added.ToArray)
         ElseIf mRaisesErrors Then
            If items Is Nothing Then Throw New ArgumentNullException("items")
         End If
      End Sub
      ''' <summary>
      ''' Accepts positions 0..Count inclusive, where Count appends. It bypasses SortedAdd, so
      ''' duplicates are not checked and sorted mode is switched off.
      ''' </summary>
      Protected Overridable Function _Insert(ByVal index As Integer, ByVal item As T) As Boolean
         If (0 <= index) AndAlso (index <= mInnerList.Count) Then
            If QueryAdding(item) Then
               mIsSorted = False
               mInnerList.Insert(index, item)
               Me.NotifyAdded(index, New T() {item})
               Return True
            End If
         ElseIf mRaisesErrors Then
            Throw New ArgumentOutOfRangeException("index", index, String.Format("index must be between 0 and {0}", mInnerList.Count))
         End If
         Return False
      End Function
      ''' <summary>
      ''' Moving an item to its current position returns False. After RemoveAt the list is one
      ''' shorter, so the target is clamped: with Count 4, index 4 becomes 3, the new last slot. No
      ''' add or remove notifications are raised.
      ''' </summary>
      Protected Overridable Function _Move(ByVal index As Integer, ByVal item As T) As Boolean
         If (0 <= index) AndAlso (index <= mInnerList.Count) Then
            Dim old As Integer = mInnerList.IndexOf(item)
            If old <> index Then
               mIsSorted = False
               mInnerList.RemoveAt(old)
               mInnerList.Insert(Math.Min(index, mInnerList.Count), item)
               Return True
            End If
         ElseIf mRaisesErrors Then
            Throw New ArgumentOutOfRangeException("index", index, String.Format("index must be between 0 and {0}", mInnerList.Count))
         End If
         Return False
      End Function
      ''' <summary>
      ''' Null entries are dropped without consulting QueryRemoving or notifying. A veto from
      ''' QueryRemoving leaves the list unchanged and returns Nothing, as does an invalid index
      ''' without RaisesErrors.
      ''' </summary>
      Protected Overridable Function _RemoveAt(ByVal index As Integer) As T
         If (0 <= index) AndAlso (index < mInnerList.Count) Then
            Dim item As T = Me.Item(index)
            If item IsNot Nothing Then
               If Me.QueryRemoving(item) Then
                  mInnerList.RemoveAt(index)
                  Me.NotifyRemoved(index, New T() {item})
               Else : Return Nothing
               End If
            Else : mInnerList.RemoveAt(index)
            End If
            Return item
         ElseIf mRaisesErrors Then
            Throw New ArgumentOutOfRangeException("index", index, String.Format("index must be between 0 and {0}", mInnerList.Count - 1))
         End If
         Return Nothing
      End Function
      ''' <summary>
      ''' Returns the index the item was found at, or -1, even if a QueryRemoving veto then kept the
      ''' item in place.
      ''' </summary>
      Protected Overridable Function _Remove(ByVal item As T) As Integer
         Dim index As Integer = Me.IndexOf(item)
         If index >= 0 Then _RemoveAt(index)
         Return index
      End Function
      ''' <summary>
      ''' Removes every item QueryRemoving allows and keeps vetoed ones in order. i advances only
      ''' past a kept item, because RemoveAt shifts the next item into slot i. Null items are
      ''' removed even if vetoed. A single NotifyRemoved at index 0 reports the removed items,
      ''' possibly as an empty array.
      ''' </summary>
      Protected Overridable Sub _Clear()
         Dim i As Integer
         Dim removed As New SysGen.List(Of T)
         While Me.mInnerList.Count > i
            Dim item As T = Me.Item(i)
            If Me.QueryRemoving(item) Then
               mInnerList.RemoveAt(i)
               removed.Add(item)
            ElseIf item Is Nothing Then
               mInnerList.RemoveAt(i)
            Else : i += 1
            End If
         End While
         Me.NotifyRemoved(0, removed.ToArray)
      End Sub

#Region " SysColl.IColl implementation "
      ''' <summary>
      ''' The ICollection members are private, so they are reachable only through an ICollection
      ''' reference, and they forward to the ArrayList.
      ''' </summary>
      Private Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
         mInnerList.CopyTo(array, index)
      End Sub
      Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
         Get
            Return mInnerList.IsSynchronized
         End Get
      End Property
      Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
         Get
            Return mInnerList.SyncRoot
         End Get
      End Property
      Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
         Return mInnerList.GetEnumerator
      End Function
#End Region

#Region " SysGen.IEnumerable(Of T) implementation "
      ''' <summary>
      ''' Adapts the ArrayList's untyped enumerator so For Each can yield T.
      ''' </summary>
      Private Function GetGenericEnumerator() As SysGen.IEnumerator(Of T) Implements SysGen.IEnumerable(Of T).GetEnumerator
         Return New Util.Collections.GenericEnumeratorAdapter(Of T)(mInnerList.GetEnumerator)
      End Function
#End Region

      ''' <summary>
      ''' The default gate rejects Nothing: it throws ArgumentNullException when RaisesErrors is
      ''' set, otherwise it returns False so callers skip the item. Overrides can add rules.
      ''' </summary>
      Protected Overridable Function QueryAdding(ByVal item As T) As Boolean
         If item IsNot Nothing Then
            Return True
         ElseIf mRaisesErrors Then
            Throw New ArgumentNullException("item")
         Else : Return False
         End If
      End Function
      ''' <summary>
      ''' The default allows every removal; overrides can veto by returning False.
      ''' </summary>
      Protected Overridable Function QueryRemoving(ByVal item As T) As Boolean
         Return True
      End Function
      ''' <summary>
      ''' Called after items are added or removed, with the first affected position; the base does
      ''' nothing.
      ''' </summary>
      Protected Overridable Sub NotifyAdded(ByVal index As Integer, ByVal items() As T)
      End Sub
      Protected Overridable Sub NotifyRemoved(ByVal index As Integer, ByVal items() As T)
      End Sub

      ''' <summary>
      ''' Places the item and returns its index, or a negative value for a rejected duplicate. When
      ''' sorted, BinarySearch on [1,3,5] for 4 returns -3, whose complement 2 is the insertion
      ''' point, so order is kept. A found item that is not allowed as a duplicate either throws
      ''' (RaisesErrors) or returns the complement of its index, e.g. 3 at index 1 gives -2; an
      ''' allowed duplicate goes in at the found index. When unsorted, the item is appended.
      ''' </summary>
      Private Function SortedAdd(ByVal item As T) As Integer
         Dim index As Integer
         If mIsSorted Then
            index = mInnerList.BinarySearch(item, mComparer)
            If index >= 0 Then ' IE the item is already in the list
               If Not mAllowsDuplicates Then
                  If mRaisesErrors Then
                     Throw New InvalidOperationException("duplicate item")
                  Else : Return Not index
                  End If
               End If
            Else
               index = Not index
            End If
            mInnerList.Insert(index, item)
         Else
            index = mInnerList.Add(item)
         End If
         Return index
      End Function
   End Class
End Namespace
