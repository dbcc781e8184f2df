' A typed list of Library objects that is also its own libraries provider, so it can be passed to
' the shared GetItems searches or to another collection's constructor. The provider constructors
' flatten a library tree into the list, using the same depth rule as those searches. They can also
' add ancestors along owner links and keep only instances of a given type, and no library is
' listed twice. Item and IndexOf are also exposed through the hierarchical collection interface.
Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Collections

''
''A collection of libraries
''
<ComVisible(True)> _
<Guid("8D0DA9E3-07EF-4F27-9793-D9F4563703F8")> _
Public Class LibraryCollection
	Inherits GenericCollection(Of Library)
	Implements IHierarchicalCollection
	Implements ILibraryCollection
	Implements ILibrariesProvider

	Public Sub New()
		MyBase.New()
	End Sub

	Private ReadOnly Property HierarchicalItem(ByVal index As Integer) As IHierarchicalObject Implements IHierarchicalCollection.Item
		Get
			Return Me.Item(index)
		End Get
	End Property

	Public Sub New(ByVal items As IEnumerable)
		MyBase.New(items)
	End Sub

	''' <summary>
	''' A depth of -1 means no limit, so the whole tree below the provider is added.
	''' </summary>
	Public Sub New(ByVal librariesProvider As ILibrariesProvider)
		MyBase.New()
		AddLibraries(librariesProvider, -1, False, Nothing)
	End Sub

	Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal type As Type)
		MyBase.New()
		AddLibraries(librariesProvider, -1, False, type)
	End Sub

	Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal searchAncestors As Boolean)
		MyBase.New()
		AddLibraries(librariesProvider, -1, searchAncestors, Nothing)
	End Sub

	Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal searchAncestors As Boolean, ByVal type As Type)
		MyBase.New()
		AddLibraries(librariesProvider, -1, searchAncestors, type)
	End Sub

	Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer)
		MyBase.New()
		AddLibraries(librariesProvider, toDepth, False, Nothing)
	End Sub

	Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal type As Type)
		MyBase.New()
		AddLibraries(librariesProvider, toDepth, False, type)
	End Sub

	Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean)
		MyBase.New()
		AddLibraries(librariesProvider, toDepth, searchAncestors, Nothing)
	End Sub

	Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean, ByVal type As Type)
		MyBase.New()
		AddLibraries(librariesProvider, toDepth, searchAncestors, type)
	End Sub

#Region "Collection Methods"

	Public Overrides ReadOnly Property Item(ByVal index As Integer) As Library Implements ILibraryCollection.Item
		Get
			Return MyBase.Item(index)
		End Get
	End Property

	Public Overrides ReadOnly Property Count() As Integer Implements ILibraryCollection.Count
		Get
			Return MyBase.Count
		End Get
	End Property

	''' <summary>
	''' Returns the collection itself, so a collection can stand wherever a library provider is
	''' accepted.
	''' </summary>
	Private ReadOnly Property ILibrariesProvider_Libraries() As LibraryCollection Implements ILibrariesProvider.Libraries
		Get
			Return Me
		End Get
	End Property

	Public Overrides Function Add(ByVal library As Library) As Integer
		Return MyBase.Add(library)
	End Function

	Public Overrides Function Remove(ByVal library As Library) As Integer
		Return MyBase.Remove(library)
	End Function

	Public Overrides Function RemoveAt(ByVal index As Integer) As Library
		Return MyBase.RemoveAt(index)
	End Function

	Public Overrides Sub Clear()
		MyBase.Clear()
	End Sub

	''
	''Returns reference to the library in the collection with the specified name.
	''
	Public Function Find(ByVal name As String) As Library
		' Option Compare Text makes the name match case-insensitive. The first match is returned,
		' and Nothing when no library matches.
		For Each library As Library In Me
			If library.Name = name Then
				Return library
			End If
		Next
	End Function

	Public Overrides Function IndexOf(ByVal library As Library) As Integer
		Return MyBase.IndexOf(library)
	End Function

	''' <summary>
	''' Items that are not libraries return -1 instead of failing the cast.
	''' </summary>
	Private Function IHierarchicalCollection_IndexOf(ByVal item As IHierarchicalObject) As Integer Implements IHierarchicalCollection.IndexOf
		If TypeOf item Is Library Then
			Return MyBase.IndexOf(DirectCast(item, Library))
		Else
			Return -1
		End If
	End Function

#End Region 'Collection Methods

	''' <summary>
	''' Flattens children before parents, with children searched at toDepth - 1. For a provider
	''' holding A whose only child is B, toDepth 2 gives [B, A] and toDepth 1 gives [A].
	''' </summary>
	Private Sub AddLibraries(ByVal librariesProvider As ILibrariesProvider, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal type As Type)

		If librariesProvider IsNot Nothing Then
			For Each library As Library In librariesProvider.Libraries
				If library IsNot Nothing Then

					If toDepth > 1 OrElse toDepth < 0 Then 'add children
						AddLibraries(library.Libraries, toDepth - 1, False, type)
					End If

					If toDepth > 0 OrElse toDepth < 0 Then 'add self
						' The type filter only limits what is added; a library that does not match
						' still has its children searched.
						If type Is Nothing OrElse type.IsInstanceOfType(library) Then
							If MyBase.IndexOf(library) < 0 Then
								MyBase.Add(library)
							End If
						End If
					End If

					' Ancestors are added at any depth, walking owners until one is not a Library,
					' and each one passes the same type filter and duplicate check.
					If searchAncestors Then
						Dim owner As Object = library.Owner

						While TypeOf owner Is Library
							Dim ancestorLibrary As Library = DirectCast(owner, Library)
							If type Is Nothing OrElse type.IsInstanceOfType(ancestorLibrary) Then
								If MyBase.IndexOf(ancestorLibrary) < 0 Then
									MyBase.Add(ancestorLibrary)
								End If
							End If
							owner = ancestorLibrary.Owner
						End While
					End If

				End If
			Next
		End If

	End Sub

End Class
