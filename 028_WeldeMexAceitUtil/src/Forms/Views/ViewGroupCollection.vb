' Holds an ordered list of view groups and merges incoming groups into it. Add, AddRange and
' Insert keep the given order, while Merge places each group by priority through GetMergePosition.
' When combining, Merge uses Find to locate a same-named group and appends the incoming views to
' it, changing that stored group in place. AddRange and Merge skip items that are not ViewGroup
' objects.
Option Compare Text

Namespace Forms.Views

Public Class ViewGroupCollection
	Implements System.Collections.ICollection


	Private mInnerList As New ArrayList


	Public Sub New()
		'* Nothing to do
	End Sub


	Public Sub New(ByVal items As ICollection)
		'* Add
		AddRange(items)
	End Sub

	''' <summary>
	''' With combine True, groups are merged by name and placed by priority; otherwise they are
	''' appended in the given order without sorting.
	''' </summary>
	Public Sub New(ByVal items As ICollection, ByVal combine As Boolean)
		'* Merge
		If combine Then
			Merge(items, combine)
		Else
			AddRange(items)
		End If
	End Sub


	Default Public ReadOnly Property Item(ByVal index As Integer) As ViewGroup
		Get
			Return mInnerList(index)
		End Get
	End Property


	Public ReadOnly Property Count() As Integer Implements ICollection.Count
		Get
			Return mInnerList.Count
		End Get
	End Property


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


	Public Sub Add(ByVal viewGroup As ViewGroup)
		mInnerList.Add(viewGroup)
	End Sub


	Public Sub AddRange(ByVal items As ICollection)
		If items IsNot Nothing Then
			For Each temp As Object In items
				If TypeOf temp Is ViewGroup Then Add(CType(temp, ViewGroup))
			Next
		End If
	End Sub


	Public Sub Insert(ByVal index As Integer, ByVal viewGroup As ViewGroup)
		mInnerList.Insert(index, viewGroup)
	End Sub


	Public Function IndexOf(ByVal viewGroup As ViewGroup) As Integer
		Return mInnerList.IndexOf(viewGroup)
	End Function


	Public Function Find(ByVal name As String) As Integer
		For i As Integer = 0 To mInnerList.Count - 1
			Dim item As ViewGroup = Me(i)
			' Option Compare Text makes this name match case-insensitive; the first match wins,
			' and -1 means none.
			If name = item.Name Then Return i
		Next

		Return -1
	End Function


	Public Sub Clear()
		mInnerList.Clear()
	End Sub


	Public Sub Merge(ByVal items As ICollection, ByVal combine As Boolean)
		If items IsNot Nothing Then
			For Each temp As Object In items
				'* Validate
				If TypeOf temp Is ViewGroup Then
					Dim group As ViewGroup = CType(temp, ViewGroup)

					'* Insert
					If Not combine Then
						Insert(GetMergePosition(group.Priority), group)

					Else
						'* Get index
						Dim index As Integer = Find(group.Name)

						'* Exists
						If index >= 0 Then
							Dim old As ViewGroup = Me(index)
							old.Views.AddRange(group.Views)

						Else
							'* Insert
							Dim newGroup As New ViewGroup(group.Name, group.Priority, group.Views)
							Insert(GetMergePosition(newGroup.Priority), newGroup)
						End If
					End If
				End If
			Next
		End If
	End Sub


	Private Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
		mInnerList.CopyTo(array, index)
	End Sub


	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return mInnerList.GetEnumerator
	End Function


	''' <summary>
	''' Returns the index of the first group with a strictly higher priority, so equal priorities
	''' land after existing ones. Example: priorities 1, 2, 2, 5 and a new 2 give index 3; an empty
	''' list gives 0.
	''' </summary>
	Private Function GetMergePosition(ByVal priority As Decimal) As Integer
		'* Loop through
		For i As Integer = 0 To mInnerList.Count - 1
			'* Check priority
			Dim group As ViewGroup = Me(i)
			If priority < group.Priority Then Return i
		Next

		Return mInnerList.Count
	End Function

End Class

End Namespace
