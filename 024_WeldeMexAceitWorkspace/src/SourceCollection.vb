Option Compare Text

Imports System.Collections

Imports WeldeMex.Aceit.Util.Broadcasting
Imports System.Runtime.InteropServices


''' <summary>
''' A collection of sources.
''' </summary>
<Global.System.Runtime.InteropServices.Guid("5EEC8488-FB7B-464D-A219-0F7B126AC46C")> _
<Global.System.Runtime.InteropServices.ComVisible(True)> _
Public Class SourceCollection
	Inherits BroadcasterBase
	Implements ISourceCollection

	Public Sub New()
	End Sub

	Public Sub New(parentInstanceName As String)
		mParentInstanceName = parentInstanceName
	End Sub

#Region "Properties"
	Default Public ReadOnly Property Item(index As Integer) As SourceBase Implements ISourceCollection.Item
		Get
			' Throws ArgumentOutOfRangeException for an index outside 0 to Count - 1.
			Return DirectCast(mInnerList(index), SourceBase)
		End Get
	End Property

	Public ReadOnly Property Count As Integer Implements ISourceCollection.Count, ICollection.Count
		Get
			Return Me.mInnerList.Count
		End Get
	End Property

#Region "ICollection Properties"
	Protected Overrides ReadOnly Property InstanceName As String
		Get
			If mParentInstanceName IsNot Nothing AndAlso mParentInstanceName.Length > 0 Then
				' For example, with parent name "Packager" this gives
				' "Packager.SourceCollection".
				Return String.Format("{0}.{1}", mParentInstanceName, TypeName(Me))
			Else
				Return TypeName(Me)
			End If
		End Get
	End Property

	Private ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
		Get
			Return mInnerList.IsSynchronized
		End Get
	End Property

	Private ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
		Get
			Return mInnerList.SyncRoot
		End Get
	End Property

#End Region

#End Region

#Region "Methods"
	''' <summary>
	''' Adds a source to the collection.
	''' </summary>
	''' <param name="source">The source to add.</param>
	Public Sub Add(source As SourceBase)
		' Duplicates are not checked, so the same source can be added more than once.
		mInnerList.Add(source)
	End Sub

	''' <summary>
	''' Adds the sources in the specified list to the collection, in order.
	''' </summary>
	''' <param name="sources">The list of sources to add.</param>
	Public Sub AddRange(sources As ICollection)
		' Throws ArgumentNullException when sources is Nothing.
		mInnerList.AddRange(sources)
	End Sub

	''' <summary>
	''' Removes the specified source from the collection.
	''' </summary>
	''' <param name="source">The source to remove.</param>
	Public Sub Remove(source As SourceBase) Implements ISourceCollection.Remove
		' Only the first occurrence is removed. Removing a source that is not in the list does
		' nothing.
		mInnerList.Remove(source)
	End Sub

	''' <summary>
	''' Removes the source at the specified index.
	''' </summary>
	''' <param name="index">The zero-based index of the source to remove.</param>
	Public Sub RemoveAt(index As Integer) Implements ISourceCollection.RemoveAt
		mInnerList.RemoveAt(index)
	End Sub

	''' <summary>
	''' Removes all sources from the collection.
	''' </summary>
	Public Sub Clear() Implements ISourceCollection.Clear
		mInnerList.Clear()
	End Sub

	''' <summary>
	''' Returns the index of a particular source.
	''' </summary>
	''' <param name="source">The source to find.</param>
	''' <returns>The index of the item if found in the list; otherwise, -1.</returns>
	Public Function IndexOf(source As SourceBase) As Integer Implements ISourceCollection.IndexOf
		Return mInnerList.IndexOf(source)
	End Function

	''' <summary>
	''' Returns the source with the specified name.
	''' </summary>
	''' <returns>The source object or Nothing if not found.</returns>
	Public Function Find(name As String) As SourceBase Implements ISourceCollection.Find
		Dim source As SourceBase
		For Each source In mInnerList
			' Option Compare Text makes this comparison case-insensitive, so "A.xml" matches
			' "a.xml". The first match wins.
			If source.Name = name Then
				Return source
			End If
		Next source
		Return Nothing
	End Function

	Public Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
		mInnerList.CopyTo(array, index)
	End Sub

	Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return mInnerList.GetEnumerator()
	End Function

#End Region

#Region "Members"
	Private mParentInstanceName As String
	Private mInnerList As ArrayList = New ArrayList()

#End Region

End Class
