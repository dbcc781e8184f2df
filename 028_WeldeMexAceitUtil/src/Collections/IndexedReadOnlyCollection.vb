Imports System

Namespace Collections
	''' <summary>
	''' This generic collection implements counting, indexed, and searchable collections 
	''' which ensure that the objects it contains always know where they are located.
	''' </summary>
    Public Class IndexedReadOnlyCollection(Of T As IndexedObjectBase)
        Inherits GenericReadOnlyCollection(Of T)

#Region "Event Delegates"

        Public Event Adding(ByVal item As T)
        Public Event Added(ByVal item As T)
        Public Event Removed(ByVal item As T)
        Public Event Changed(ByVal item As T)

#End Region

#Region " Declarations "

        Protected mIsLocked As Boolean

#End Region

#Region " Create "

        Public Sub New(ByVal owner As Object)
            MyBase.New(owner)
        End Sub

		''' <summary>
		''' Create some stuff; also the constructor without arguments (no items), so subclasses
		''' have one to call.
		''' </summary>
        Public Sub New(ByVal ParamArray items() As T)
            MyBase.New(items)
        End Sub

        Public Sub New(ByVal owner As Object, ByVal ParamArray items() As T)
            MyBase.New(owner, items)
        End Sub

        Public Sub New(ByVal items As ICollection)
            MyBase.New(items)
        End Sub

        Public Sub New(ByVal owner As Object, ByVal items As ICollection)
            MyBase.New(owner, items)
        End Sub

        Public Sub New(ByVal items As IEnumerable)
            MyBase.New(items)
        End Sub

        Public Sub New(ByVal owner As Object, ByVal items As IEnumerable)
            MyBase.New(owner, items)
        End Sub

        ''' <summary>
        ''' Sorting reorders items without passing through add or remove, so every item's stored
        ''' position is rewritten here.
        ''' </summary>
        Private Sub OnCollectionSorted(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Sorted
            Me.Reindex()
        End Sub

#End Region

#Region " Publicly Accessible Routines "

#End Region

#Region " Protected Routines "

        ''' <summary>
		''' Called to add an item to the collection.
		''' </summary>
        Protected Overrides Function _Add(ByVal Item As T) As Integer
            ' CheckLock either returns True or throws InvalidOperationException, so a locked
            ' collection raises instead of returning 0. The same holds for insert, remove and
            ' clear.
            Return If(CheckLock(), MyBase._Add(Item), 0)
        End Function

		''' <summary>
		''' Called to insert an item into the collection.
		''' </summary>
        Protected Overrides Function _Insert(ByVal index As Integer, ByVal Item As T) As Boolean
            Return If(CheckLock(), MyBase._Insert(index, Item), False)
        End Function

		''' <summary>
		''' Called to remove an item from the collection.
		''' </summary>
        Protected Overrides Function _RemoveAt(ByVal index As Integer) As T
            Return If(CheckLock(), MyBase._RemoveAt(index), Nothing)
        End Function

        ''' <summary>
        ''' Returns Find's result, and nothing is removed when it is negative. A locked collection
        ''' throws from _RemoveAt.
        ''' </summary>
        Protected Overridable Overloads Function _Remove(ByVal key As String) As Integer
            Dim Index As Integer
        Index = Find(key)
        If Index >= 0 Then
            _RemoveAt(Index)
        End If
            Return Index
        End Function

		''' <summary>
		''' Called to remove all items from the collection.
		''' </summary>
		Protected Overrides Sub _Clear()
            If CheckLock() Then
                MyBase._Clear()
            End If
        End Sub

		''' <summary>
		''' Called to receive the change notification of an item.
		''' </summary>
		Private Sub OnItemChanged(Item As IndexedObjectBase)
            ' Changes from an IndexedObjectBase that is not a T are dropped, since Changed is
            ' typed to T.
            If GetType(T).IsInstanceOfType(Item) Then
                RaiseEvent Changed(CType(Item, T))
            End If
        End Sub


#End Region

#Region " Overrides Events "

		''' <summary>
		''' Called when items are about to be added to the collection.
		''' </summary>
		''' <param name="Item">Item that is about to be added</param>
		''' <returns>Return True to allow the add, return false to not allow the add.</returns>
		Protected Overrides Function QueryAdding(ByVal Item As T) As Boolean

            ' Only an item with no collection is accepted. An item owned by another collection
            ' throws. Nothing, or an item already in this collection, falls through to the default
            ' False and is refused.
            If (Item IsNot Nothing) AndAlso (Item.Collection Is Nothing) Then
                RaiseEvent Adding(Item) ' inform devloper that a item is comming into the collection....
                Return True
            ElseIf (Item IsNot Nothing) AndAlso (Item.Collection IsNot Me) Then
                Throw New ArgumentException("item is already associated with a collection")
            End If

        End Function

		''' <summary>
		''' Called when items are about to be removed from the collection.
		''' </summary>
		Protected Overrides Function QueryRemoving(ByVal Item As T) As Boolean

            ' Disassociate runs before the removal itself and before Removed is raised.
            If (Item IsNot Nothing) Then Item.Disassociate()
            Return True
        End Function

		''' <summary>
		''' Called when items have just been added to the collection.
		''' </summary>
		Protected Overrides Sub NotifyAdded(ByVal index As Integer, ByVal items() As T)

            ' New items sit contiguously from index, so each gets index, index+1 and so on as it
            ' is associated. Reindex then renumbers the items that shifted up behind them.
            Dim i As Integer = index
            For Each Item As T In items
                Item.Associate(Me, AddressOf OnItemChanged, i)
                i += 1
                RaiseEvent Added(Item) 'inform others'
            Next

            Me.Reindex(index)

        End Sub

		''' <summary>
		''' Called when items have just been removed from the collection.
		''' </summary>
		Protected Overrides Sub NotifyRemoved(ByVal index As Integer, ByVal items() As T)
        ' Items behind the removed ones shifted down. Renumbering from index fixes their positions
        ' before any Removed handler runs.
        Me.Reindex(index)

            For Each Item As T In items
                RaiseEvent Removed(Item)
            Next

    End Sub

#End Region

#Region " Indexing As Per Structure of managed Array "

		''' <summary>
		''' Called to update the internal indexing of items in the collection.
		''' </summary>
		Protected Sub Reindex(Optional ByVal start As Integer = 0, Optional ByVal itemCount As Integer = 0)
            ' start may equal Count, which means there is nothing to do. itemCount 0 means through
            ' the end. For example, with Count 5, start 2 and itemCount 0, positions 2 to 4 are
            ' renumbered.
            If (start < 0) OrElse (Count < start) Then Throw New ArgumentOutOfRangeException("start is out of range")
            If (Count = start) Then
                ' nothing to reindex
                Return
            End If
            If (itemCount < 0) OrElse (Count - start < itemCount) Then Throw New ArgumentOutOfRangeException("count")
            If (itemCount = 0) Then itemCount = Count - start
            For i As Integer = start To start + itemCount - 1
                Dim Item As T = Me(i)
                If (Item IsNot Nothing) Then Item.SetIndex(i)
            Next

    End Sub

#End Region

#Region " Private Routines "

        Private Function CheckLock() As Boolean
            If mIsLocked Then Throw New InvalidOperationException(String.Format("{0} collection is locked", GetType(T).Name))

            Return True
        End Function

#End Region

    End Class

End Namespace
