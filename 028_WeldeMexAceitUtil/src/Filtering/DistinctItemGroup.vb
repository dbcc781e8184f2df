' Holds a group of items together with the value they share and an optional provider for that
' value, exposed to COM under a fixed GUID. Every collection operation is forwarded unchanged to a
' private ArrayList, so ordering, equality and index rules are those of ArrayList, and items of
' any type, including Nothing and duplicates, are accepted. DistinctValue and
' DistinctValueProvider are plain stored properties, and nothing here checks that added items
' match the distinct value.
Option Compare Text

Imports System.Collections
Imports System.Runtime
Imports System.Runtime.InteropServices


Namespace Filtering

<ComVisible(True), Guid("EC1E9B28-F2ED-453A-8106-E0C7BB38F8D8")> _
Public Class DistinctItemGroup

    Implements IDistinctItemGroup

#Region " Private Member Variables "

    Private mDistinctValue As Object
    Private mDistinctValueProvider As IItemValueProvider
    ''' <summary>
    ''' Created with the instance and never replaced, so every delegating member can use it without
    ''' a null check.
    ''' </summary>
    Private mInnerList As New ArrayList

#End Region

#Region " Public Constructors "

    Public Sub New()
    End Sub

    Public Sub New(ByVal distinctValue As Object)
        mDistinctValue = distinctValue
    End Sub

    Public Sub New(ByVal distinctValue As Object, ByVal distinctValueProvider As IItemValueProvider)
        mDistinctValue = distinctValue
        mDistinctValueProvider = distinctValueProvider
    End Sub

#End Region

#Region " Public Instance Properties "

    Public Property [DistinctValue]() As Object Implements IDistinctItemGroup.DistinctValue
        Get
            Return mDistinctValue
        End Get
        Set(ByVal Value As Object)
            mDistinctValue = Value
        End Set
    End Property

    Public Property [DistinctValueProvider]() As IItemValueProvider Implements IDistinctItemGroup.DistinctValueProvider
        Get
            Return mDistinctValueProvider
        End Get
        Set(ByVal Value As IItemValueProvider)
            mDistinctValueProvider = Value
        End Set
    End Property

    Public ReadOnly Property [Item](ByVal index As Integer) As Object Implements IDistinctItemGroup.Item
        Get
            ' Valid indexes run from 0 to Count - 1; any other index makes ArrayList throw
            ' ArgumentOutOfRangeException.
            Return Me.mInnerList(index)
        End Get
    End Property

    Public ReadOnly Property [Count]() As Integer Implements ICollection.Count
        Get
            Return Me.mInnerList.Count
        End Get
    End Property

#Region " ICollection "

    ''' <summary>
    ''' Private, so these ICollection members are reachable only through the interface; they report
    ''' the inner list's own synchronization state and lock object.
    ''' </summary>
    Private ReadOnly Property _IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return mInnerList.IsSynchronized
        End Get
    End Property

    Private ReadOnly Property _SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return mInnerList.SyncRoot
        End Get
    End Property

#End Region

#End Region

#Region " Public Instance Methods "

    Public Sub Add(ByVal item As Object) Implements IDistinctItemGroup.Add
        Me.mInnerList.Add(item)
    End Sub

    Public Sub AddRange(ByVal items As ICollection) Implements IDistinctItemGroup.AddRange
        Me.mInnerList.AddRange(items)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal item As Object) Implements IDistinctItemGroup.Insert
        ' index may equal Count, which appends the item at the end.
        Me.mInnerList.Insert(index, item)
    End Sub

    Public Sub Remove(ByVal item As Object) Implements IDistinctItemGroup.Remove
        ' Removes only the first item that Equals the argument and does nothing when none matches.
        Me.mInnerList.Remove(item)
    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements IDistinctItemGroup.RemoveAt
        Me.mInnerList.RemoveAt(index)
    End Sub

    Public Sub Clear() Implements IDistinctItemGroup.Clear
        Me.mInnerList.Clear()
    End Sub

    Public Function IndexOf(ByVal item As Object) As Integer Implements IDistinctItemGroup.IndexOf
        Return Me.mInnerList.IndexOf(item)
    End Function

#Region " ArrayList "

    Public Function BinarySearch(ByVal value As Object) As Integer
        ' The list must already be sorted by the same ordering, or the result is meaningless. When
        ' the value is missing, the result is the bitwise complement of its insertion point:
        ' searching 4 in 1, 3, 5 gives -3, and Not -3 is 2.
        Return Me.mInnerList.BinarySearch(value)
    End Function

    Public Function BinarySearch(ByVal value As Object, ByVal comparer As IComparer) As Integer
        Return Me.mInnerList.BinarySearch(value, comparer)
    End Function

    Public Function BinarySearch(ByVal index As Integer, ByVal count As Integer, ByVal value As Object, ByVal comparer As IComparer) As Integer Implements IDistinctItemGroup.BinarySearch
        Return Me.mInnerList.BinarySearch(index, count, value, comparer)
    End Function

#End Region

#Region " ICollection "

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        Me.mInnerList.CopyTo(array, index)
    End Sub

#End Region

#Region " IEnumerable "

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Adding or removing items while this enumerator is in use invalidates it, and its next
        ' MoveNext throws.
        Return Me.mInnerList.GetEnumerator()
    End Function

#End Region

#End Region

End Class

End Namespace
