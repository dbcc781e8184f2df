Namespace Collections
#If _MyType <> "Empty" Then

''' <summary>
'''   A collection of items with check boxes on a tree or list.
''' </summary>
Public Class CheckedObjectCollection
	Inherits GenericCollection(Of IndexedObjectBase)

#Region " Attributes "

	''' <summary>
	'''   An index against the object list for the indexed data.
	''' </summary>
	Private mLinkedIndices As SortedValueCollection(Of Integer)

#End Region ' Attributes

#Region " Constructors "

	''' <summary>
	'''   Initializes a new instance of <see cref="CheckedObjectCollection" />.
	''' </summary>
	Public Sub New()
		' The default index starts empty, so Add and Remove keep list positions in step with the
		' sorted Index values.
		mLinkedIndices = New SortedValueCollection(Of Integer)()
	End Sub ' New

	''' <summary>
	'''   Initializes a new instance of <see cref="CheckedObjectCollection" />.
	''' </summary>
	''' <param name="linkedIndices">
	'''   An index against the object list for the indexed data.
	''' </param>
	Public Sub New(ByVal linkedIndices As SortedValueCollection(Of Integer))
		' Nothing is accepted here; Add then rejects duplicates through Contains, and Remove falls
		' back to the base removal.
		mLinkedIndices = linkedIndices
	End Sub ' New

#End Region ' Constructors

#Region " Methods "

	''' <summary>
	'''   Removes the object from the list.
	''' </summary>
	''' <param name="item">
	'''   Object to remove.
	''' </param>
	''' <returns>The index the item was located at.</returns>
	Public Overrides Function Remove(ByVal item As IndexedObjectBase) As Integer
		If (Not mLinkedIndices Is Nothing) Then
			' The slot of item.Index in the sorted index is the item's slot in the list. A
			' negative result leaves the list unchanged.
			Dim index As Integer = mLinkedIndices.Remove(item.Index)
			If (0 <= index) Then
				' This calls the base method directly, because this class's _RemoveAt would remove
				' the index entry a second time.
				MyBase._RemoveAt(index)
			End If
			Return index
		Else
			Return MyBase._Remove(item)
		End If
	End Function ' Remove

	''' <summary>
	'''   Adds an item to the end of the list.
	''' </summary>
	''' <param name="item">
	'''   Item to add.
	''' </param>
	''' <returns>The index of the item.</returns>
	Protected Overrides Function _Add(ByVal item As IndexedObjectBase) As Integer
		If (Not mLinkedIndices Is Nothing) Then
			' The item is inserted at the slot the sorted index chose, so list order follows
			' Index. A negative slot adds nothing and returns -1.
			Dim index As Integer = mLinkedIndices.Add(item.Index)
			If (0 <= index) Then
				MyBase._Insert(index, item)
				Return index
			Else
				Return -1
			End If
		Else
			If (Not Me.Contains(item)) Then
				Return MyBase._Add(item)
			End If
			Return -1
		End If
	End Function ' _Add

	''' <summary>
	'''   Removes the object at the given index
	''' </summary>
	''' <param name="index">
	'''   Object to remove.
	''' </param>
	''' <returns>The item removed.</returns>
	Protected Overrides Function _RemoveAt(ByVal index As Integer) As IndexedObjectBase
		If (Not mLinkedIndices Is Nothing) Then
			' The index entry is dropped at the same position before the list entry, so the two
			' stay aligned.
			mLinkedIndices.RemoveAt(index)
		End If
		Return MyBase._RemoveAt(index)
	End Function ' _RemoveAt

	''' <summary>
	'''   Clears out the list.
	''' </summary>
	Protected Overrides Sub _Clear()
		If (Not mLinkedIndices Is Nothing) Then
			mLinkedIndices.Clear()
		End If
		MyBase._Clear()
	End Sub ' _Clear

#End Region ' Methods

End Class ' CheckedObjectCollection
#End If
End Namespace
