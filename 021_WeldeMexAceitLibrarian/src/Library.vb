' A library is a data object backed by a source: its folder and package children become child
' libraries, and its library.rtf file becomes its definition. Children load the first time
' Libraries or Definition is read. Each library keeps an owner, and the chain of Library owners is
' what ancestor searches walk upward. The shared GetItems overloads collect items from a library
' tree down to a chosen depth into a list or a merged hashtable. One processed-library list per
' query keeps any library from contributing twice. A properties tracker and an aggregates tracker
' together give IsModified, and Commit resets both.
Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Workspace

''
''This class represents a library.
''
<ComVisible(True)> _
<Guid("9ABF4508-4782-4233-8A2C-928159DBACFA")> _
Partial Public Class Library
	Inherits DataObjectBase
	Implements ILibrary
	Implements ISourceEvents
	Implements ILibrariesProvider
	Implements IHasSource
	Implements IHierarchicalObject

	''' <summary>
	''' Set only by the constructors and passed on to every child library that LibraryFactory
	''' creates.
	''' </summary>
	Private mIsSystem As Boolean
	Private mName As String
	''' <summary>
	''' Parent object given at construction. A Library owner is followed by ancestor searches, and
	''' any other owner ends the chain.
	''' </summary>
	Private mOwner As Object
	Private mDefinition As Definition
	''' <summary>
	''' Child libraries, filled while the source loads and turned back into child sources when the
	''' source is updated.
	''' </summary>
	Private mLibraries As LibraryCollection

	''' <summary>
	''' Its HasModifiedValues, together with the aggregates tracker, decides IsModified.
	''' </summary>
	Private mPropertiesTracker As PropertiesTracker
	''' <summary>
	''' Disabled while children are loaded or child sources are rebuilt, so those additions are not
	''' recorded as edits.
	''' </summary>
	Private mAggregatesTracker As AggregatesTracker

#Region "Class Methods"

	''' <summary>
	''' True only when the runtime type is exactly Library, so a derived library such as WbsLibrary
	''' returns False.
	''' </summary>
	Public Shared Function IsBaseLibrary(ByVal library As Library) As Boolean
		Return library.GetType Is GetType(Library)
	End Function

#Region "Shared Get To Depth"

	''' <summary>
	''' These callbacks let the caller choose what each library contributes (a collection or a
	''' dictionary), which libraries are descended into, and which library stands in for an
	''' ancestor.
	''' </summary>
	Public Delegate Function GetItemCollectionDelegate(ByVal library As Library) As ICollection

	Public Delegate Function GetItemDictionaryDelegate(ByVal library As Library) As IDictionary

	Public Delegate Function GetItemLibraryDelegate(ByVal library As Library) As Library

	Public Delegate Function IsRelevantLibraryDelegate(ByVal library As Library) As Boolean

	''' <summary>
	''' The shorter overloads fill in defaults: every library is relevant, and each ancestor is its
	''' own identity.
	''' </summary>
	Public Shared Function GetItems(ByVal librariesProvider As ILibrariesProvider, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal getItemCollection As GetItemCollectionDelegate) As ICollection

		Return GetItems(librariesProvider, toDepth, searchAncestors, getItemCollection, AddressOf LibraryIsRelevant, AddressOf GetLibraryIdentity)

	End Function

	Public Shared Function GetItems(ByVal librariesProvider As ILibrariesProvider, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal getItemCollection As GetItemCollectionDelegate, _
	  ByVal isRelevantLibrary As IsRelevantLibraryDelegate) As ICollection

		Return GetItems(librariesProvider, toDepth, searchAncestors, getItemCollection, isRelevantLibrary, AddressOf GetLibraryIdentity)

	End Function

	Public Shared Function GetItems(ByVal librariesProvider As ILibrariesProvider, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal getItemCollection As GetItemCollectionDelegate, _
	  ByVal getItemLibrary As GetItemLibraryDelegate) As ICollection

		Return GetItems(librariesProvider, toDepth, searchAncestors, getItemCollection, AddressOf LibraryIsRelevant, getItemLibrary)

	End Function

	Public Shared Function GetItems(ByVal librariesProvider As ILibrariesProvider, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal getItemCollection As GetItemCollectionDelegate, _
	  ByVal isRelevantLibrary As IsRelevantLibraryDelegate, _
	  ByVal getItemLibrary As GetItemLibraryDelegate) As ICollection

		' A single library is searched from itself, while any other provider has each of its
		' libraries searched at the same depth; for example, a library L with child C and toDepth
		' 2 yields C's items then L's. A Nothing provider falls through and returns Nothing.
		If TypeOf librariesProvider Is Library Then

			' The new ArrayList is the processed-library list shared by the whole recursion. The
			' library passed in directly is not checked against isRelevantLibrary.
			Return GetItemsFromLibrary(New ArrayList, DirectCast(librariesProvider, Library), toDepth, searchAncestors, isRelevantLibrary, getItemCollection, getItemLibrary)

		ElseIf librariesProvider IsNot Nothing Then

			Return GetItemsFromLibraries(New ArrayList, librariesProvider.Libraries, toDepth, searchAncestors, isRelevantLibrary, getItemCollection, getItemLibrary)

		End If

	End Function

	Public Shared Function GetItems(ByVal librariesProvider As ILibrariesProvider, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal getItemDictionary As GetItemDictionaryDelegate) As IDictionary

		Return GetItems(librariesProvider, toDepth, searchAncestors, getItemDictionary, AddressOf LibraryIsRelevant)

	End Function

	Public Shared Function GetItems(ByVal librariesProvider As ILibrariesProvider, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal getItemDictionary As GetItemDictionaryDelegate, _
	  ByVal isRelevantLibrary As IsRelevantLibraryDelegate) As IDictionary

		' Same dispatch as the collection form, but the results are merged by key instead of
		' appended.
		If TypeOf librariesProvider Is Library Then

			Return GetItemsFromLibrary(New ArrayList, DirectCast(librariesProvider, Library), toDepth, searchAncestors, isRelevantLibrary, getItemDictionary)

		ElseIf librariesProvider IsNot Nothing Then

			Return GetItemsFromLibraries(New ArrayList, librariesProvider.Libraries, toDepth, searchAncestors, isRelevantLibrary, getItemDictionary)

		End If

	End Function

	''' <summary>
	''' Relevance decides which libraries are descended into, so an irrelevant library is skipped
	''' together with its whole subtree. Each library is searched without ancestors here.
	''' </summary>
	Private Shared Function GetItemsFromLibraries(ByVal processedLibraries As ArrayList, _
	  ByVal libraries As LibraryCollection, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal isRelevantLibrary As IsRelevantLibraryDelegate, _
	  ByVal getItemCollection As GetItemCollectionDelegate, _
	  ByVal getItemLibrary As GetItemLibraryDelegate) As ICollection

		Dim items As New ArrayList
		For Each library As Library In libraries
			If isRelevantLibrary(library) Then
				AddCollectionToArrayList(items, GetItemsFromLibrary(processedLibraries, library, toDepth, False, isRelevantLibrary, getItemCollection, getItemLibrary))
			End If
		Next

		' Ancestors are gathered once, after all subtrees, for every library in the collection
		' whether relevant or not.
		If searchAncestors Then
			For Each library As Library In libraries
				AddCollectionToArrayList(items, GetItemsFromAncestors(processedLibraries, library, getItemCollection, getItemLibrary))
			Next
		End If

		Return items
	End Function

	Private Shared Function GetItemsFromLibraries(ByVal processedLibraries As ArrayList, _
	  ByVal libraries As LibraryCollection, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal isRelevantLibrary As IsRelevantLibraryDelegate, _
	  ByVal getItemDictionary As GetItemDictionaryDelegate) As IDictionary

		Dim items As New Hashtable
		For Each library As Library In libraries
			If isRelevantLibrary(library) Then
				' Merge order sets precedence: a later library in the collection, and then any
				' ancestor, overwrites a matching key from an earlier one.
				MergeDictionaryIntoHashtable(items, GetItemsFromLibrary(processedLibraries, library, toDepth, False, isRelevantLibrary, getItemDictionary))
			End If
		Next

		If searchAncestors Then
			For Each library As Library In libraries
				MergeDictionaryIntoHashtable(items, GetItemsFromAncestors(processedLibraries, library, getItemDictionary))
			Next
		End If

		Return items
	End Function

	''' <summary>
	''' Depth counts this library as level 1. With toDepth 2, the children are enumerated at depth 1
	''' (their own items only) and then this library; toDepth 1 gives only this library and 0 gives
	''' nothing. A negative value recurses without limit, because toDepth - 1 stays negative.
	''' </summary>
	Private Shared Function GetItemsFromLibrary(ByVal processedLibraries As ArrayList, _
	  ByVal library As Library, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal isRelevantLibrary As IsRelevantLibraryDelegate, _
	  ByVal getItemCollection As GetItemCollectionDelegate, _
	  ByVal getItemLibrary As GetItemLibraryDelegate) As ICollection

		Dim items As New ArrayList

		If toDepth > 1 OrElse toDepth < 0 Then 'enumerate children
			If library IsNot Nothing Then
				' Children come first, so descendants' items appear before this library's own.
				AddCollectionToArrayList(items, GetItemsFromLibraries(processedLibraries, _
				  library.Libraries, toDepth - 1, False, isRelevantLibrary, getItemCollection, getItemLibrary))
			End If
		End If

		If toDepth > 0 OrElse toDepth < 0 Then 'enumerate self
			If library IsNot Nothing Then
				' Skips a library already handled earlier in this query, for example an ancestor
				' already reached from a sibling.
				If processedLibraries.IndexOf(library) < 0 Then
					processedLibraries.Add(library)
					AddCollectionToArrayList(items, getItemCollection(library))
				End If
			End If
		End If

		If searchAncestors Then
			' Only the top-level call asks for ancestors; recursive calls pass False.
			AddCollectionToArrayList(items, GetItemsFromAncestors(processedLibraries, library, getItemCollection, getItemLibrary))
		End If

		Return items

	End Function

	''' <summary>
	''' Same traversal as the collection version. Because merging overwrites, this library's values
	''' replace same-key values from its children, and ancestor values replace both.
	''' </summary>
	Private Shared Function GetItemsFromLibrary(ByVal processedLibraries As ArrayList, _
	  ByVal library As Library, _
	  ByVal toDepth As Integer, _
	  ByVal searchAncestors As Boolean, _
	  ByVal isRelevantLibrary As IsRelevantLibraryDelegate, _
	  ByVal getItemDictionary As GetItemDictionaryDelegate) As IDictionary

		Dim items As New Hashtable

		If toDepth > 1 OrElse toDepth < 0 Then 'enumerate children
			If library IsNot Nothing Then
				MergeDictionaryIntoHashtable(items, GetItemsFromLibraries(processedLibraries, _
				library.Libraries, toDepth - 1, False, isRelevantLibrary, getItemDictionary))
			End If
		End If

		If toDepth > 0 OrElse toDepth < 0 Then 'enumerate self
			If library IsNot Nothing Then
				If processedLibraries.IndexOf(library) < 0 Then
					processedLibraries.Add(library)
					MergeDictionaryIntoHashtable(items, getItemDictionary(library))
				End If
			End If
		End If

		If searchAncestors Then
			MergeDictionaryIntoHashtable(items, GetItemsFromAncestors(processedLibraries, library, getItemDictionary))
		End If

		Return items

	End Function

	''' <summary>
	''' Walks owner links upward until an owner is not a Library. For each ancestor, getItemLibrary
	''' picks the library whose items are taken. A Nothing identity contributes nothing but does not
	''' stop the walk, and an identity already processed adds nothing again.
	''' </summary>
	Private Shared Function GetItemsFromAncestors(ByVal processedLibraries As ArrayList, _
	  ByVal descendantLibrary As Library, _
	  ByVal getItemCollection As GetItemCollectionDelegate, _
	  ByVal getItemLibrary As GetItemLibraryDelegate) As ICollection

		Dim ancestorItems As New ArrayList

		If descendantLibrary IsNot Nothing Then
			Dim owner As Object = descendantLibrary.Owner

			While TypeOf owner Is Library
				Dim ancestorLibrary As Library = DirectCast(owner, Library)
				Dim libraryIdentity As Library = getItemLibrary(ancestorLibrary)

				If libraryIdentity IsNot Nothing AndAlso processedLibraries.IndexOf(libraryIdentity) < 0 Then
					processedLibraries.Add(libraryIdentity)
					AddCollectionToArrayList(ancestorItems, getItemCollection(libraryIdentity))
				End If

				' The ancestor itself is also marked, not only its identity, so a later
				' self-enumeration in the same query skips it.
				processedLibraries.Add(ancestorLibrary)
				owner = ancestorLibrary.Owner
			End While
		End If

		Return ancestorItems

	End Function

	''' <summary>
	''' Dictionary form without identity mapping. Each unprocessed ancestor is merged nearer first,
	''' so a farther ancestor overwrites a nearer one's value for the same key.
	''' </summary>
	Private Shared Function GetItemsFromAncestors(ByVal processedLibraries As ArrayList, _
	  ByVal descendantLibrary As Library, _
	  ByVal getItemDictionary As GetItemDictionaryDelegate) As IDictionary

		Dim ancestorItems As New Hashtable

		If descendantLibrary IsNot Nothing Then
			Dim owner As Object = descendantLibrary.Owner

			While TypeOf owner Is Library
				Dim ancestorLibrary As Library = DirectCast(owner, Library)

				If processedLibraries.IndexOf(ancestorLibrary) < 0 Then
					processedLibraries.Add(ancestorLibrary)
					MergeDictionaryIntoHashtable(ancestorItems, getItemDictionary(ancestorLibrary))
				End If

				processedLibraries.Add(ancestorLibrary)
				owner = ancestorLibrary.Owner
			End While
		End If

		Return ancestorItems

	End Function

	''' <summary>
	''' A Nothing dictionary is ignored. For a key already present, the incoming value replaces the
	''' old one: merging {a:2} into {a:1} leaves {a:2}.
	''' </summary>
	Private Shared Sub MergeDictionaryIntoHashtable(ByVal hashtable As Hashtable, ByVal dictionary As IDictionary)

		If dictionary IsNot Nothing Then
			For Each k As Object In dictionary.Keys
				hashtable(k) = dictionary(k)
			Next
		End If

	End Sub

	''' <summary>
	''' A Nothing collection adds nothing.
	''' </summary>
	Private Shared Sub AddCollectionToArrayList(ByVal arrayList As ArrayList, ByVal collection As ICollection)
		If collection IsNot Nothing Then
			arrayList.AddRange(collection)
		End If
	End Sub

	''
	''Default content filter delegate returns all libraries as being relevant
	''
	Private Shared Function LibraryIsRelevant(ByVal library As Library) As Boolean
		Return True
	End Function

	''
	''Default library identity delegate returns the library as the identity
	''
	Private Shared Function GetLibraryIdentity(ByVal library As Library) As Library
		Return library
	End Function

#End Region 'Shared Get To Depth

#End Region 'Class Methods


#Region "Instance Methods"

	''
	''Raised to the application when reloading is necessary
	''
	Public Event Reloading As ISourceEvents.ReloadingEventHandler Implements ISourceEvents.Reloading

	''' <summary>
	''' Delegates to the two-argument form with a Nothing second argument; Clone uses the same form
	''' with an owner.
	''' </summary>
	Public Sub New(ByVal library As Library)

		Me.New(library, Nothing)

	End Sub

	''
	''Creates a new library
	''
	Friend Sub New(ByVal isSystem As Boolean)
		' Each Friend overload first runs another constructor, then sets the system flag and,
		' where given, the owner.
		Me.New()
		mIsSystem = isSystem

	End Sub

	''
	''Creates a new library
	''
	Friend Sub New(ByVal isSystem As Boolean, ByVal owner As Object)
		Me.New()
		mIsSystem = isSystem
		mOwner = owner
	End Sub

	''
	''Creates a new library
	''
	Friend Sub New(ByVal name As String, ByVal isSystem As Boolean)
		Me.New(name)
		mIsSystem = isSystem
	End Sub

	''
	''Creates a new library
	''
	Friend Sub New(ByVal name As String, ByVal isSystem As Boolean, ByVal owner As Object)
		Me.New(name)
		mIsSystem = isSystem
		mOwner = owner
	End Sub

	''
	''Creates a new library
	''
	Friend Sub New(ByVal source As SourceBase, ByVal isSystem As Boolean)
		Me.New(source)
		mIsSystem = isSystem
	End Sub

	''
	''Creates a new library
	''
	Friend Sub New(ByVal source As SourceBase, ByVal isSystem As Boolean, ByVal owner As Object)
		Me.New(source)
		mIsSystem = isSystem
		mOwner = owner
	End Sub


#Region "ILibrary Members"

	Public ReadOnly Property IsSystem() As Boolean Implements ILibrary.IsSystem
		Get
			Return mIsSystem
		End Get
	End Property


	''' <summary>
	''' Set through the properties tracker, so a rename counts toward IsModified.
	''' GetSubordinantDataObjects later compares this name with the source name to decide whether to
	''' open a folder under the new name.
	''' </summary>
	Public Overridable Property Name() As String Implements ILibrary.Name
		Get
			Return mName
		End Get
		Set(ByVal value As String)
			mPropertiesTracker.SetValue(mName, value)
		End Set
	End Property

	Public Overrides Property Source() As SourceBase Implements ILibrary.Source, IHasSource.Source
		Get
			Return MyBase.Source
		End Get
		Set(ByVal value As SourceBase)
			MyBase.Source = value
		End Set
	End Property

	Public ReadOnly Property Owner() As Object Implements ILibrary.Owner
		Get
			Return mOwner
		End Get
	End Property

	Public ReadOnly Property Libraries() As LibraryCollection Implements ILibrary.Libraries, ILibrariesProvider.Libraries
		Get
			' Asks the base to load the source (not reloading, deep) before returning, so the
			' first read fills the children and the definition.
			LoadSource(False, True)
			Return mLibraries
		End Get
	End Property

	Public ReadOnly Property Definition() As Definition
		Get
			' Same load-on-read as Libraries; during that load the definition gets its source if a
			' library.rtf file is found.
			LoadSource(False, True)
			Return mDefinition
		End Get
	End Property

	''' <summary>
	''' Here the key is only forwarded to each child, recursively down the tree; overrides can add
	''' signing of their own.
	''' </summary>
	Public Overridable Sub Sign(ByVal signingKey As ISigningKey) Implements ILibrary.Sign

		For Each library As Library In mLibraries
			library.Sign(signingKey)
		Next

	End Sub

#End Region 'ILibrary Members

	Public Overrides ReadOnly Property IsModified() As Boolean
		Get
			' Modified when either a tracked property such as Name or a tracked aggregate has
			' changed.
			If mPropertiesTracker.HasModifiedValues = False AndAlso _
			  mAggregatesTracker.HasModifiedItems = False Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	Protected Overrides ReadOnly Property PropertiesTracker() As PropertiesTracker
		Get
			Return mPropertiesTracker
		End Get
	End Property

	Protected Overrides ReadOnly Property AggregatesTracker() As AggregatesTracker
		Get
			Return mAggregatesTracker
		End Get
	End Property

#Region "IHierarchicalObject Members"

	Private ReadOnly Property Children() As IHierarchicalCollection Implements IHierarchicalObject.Children
		Get
			Return Libraries
		End Get
	End Property

	Private ReadOnly Property Parent() As IHierarchicalObject Implements IHierarchicalObject.Parent
		Get
			' Returns Nothing when the owner is not a hierarchical object, for example a top-level
			' library with no owner.
			If TypeOf mOwner Is IHierarchicalObject Then
				Return DirectCast(mOwner, IHierarchicalObject)
			End If
		End Get
	End Property

	Private ReadOnly Property Siblings() As IHierarchicalCollection Implements IHierarchicalObject.Siblings
		Get
			' For a library created by LibraryFactory, this is the owner's child list, which
			' includes this library. It returns Nothing when the owner provides no libraries.
			If TypeOf mOwner Is ILibrariesProvider Then
				Return DirectCast(mOwner, ILibrariesProvider).Libraries
			End If
		End Get
	End Property

#End Region 'IHierarchicalObject Members

	Public Function Clone() As Library
		Return Clone(Nothing)
	End Function

	''' <summary>
	''' Overridable so derived types can clone as their own type. This version builds a plain
	''' Library from Me with the given owner.
	''' </summary>
	Public Overridable Function Clone(ByVal owner As Library) As Library
		Return New Library(Me, owner)
	End Function

	Public Overrides Sub Commit()
		' The base commit runs first, and then both trackers are reset, so later edits are
		' measured from the committed state.
		MyBase.Commit()
		mAggregatesTracker.Reset()
		mPropertiesTracker.Reset()
	End Sub

#Region "Source Methods"

	''
	''Loads the child libraries and subordinate sources of the library
	''
	Protected NotOverridable Overrides Function OnLoadingSource(ByVal reloading As Boolean, ByVal deep As Boolean) As Boolean

		' The Finally block re-enables the tracker even when loading throws or returns early.
		mAggregatesTracker.Disable()
		Try
			' When the base reports the load as handled, the child sources are not scanned again.
			If MyBase.OnLoadingSource(reloading, deep) Then
				Return True
			End If

			If MyBase.Source IsNot Nothing Then
				For Each childSource As SourceBase In MyBase.Source.Children
					' Subordinate sources (library.rtf by default) are consumed by the library
					' itself and never become children. Only folder and package children become
					' libraries, and other files are ignored.
					If Not SubordinateSource(childSource) Then
						If childSource.Type = SourceTypeEnum.package OrElse childSource.Type = SourceTypeEnum.folder Then
							Dim library As Library = LibraryFactory(childSource)
							If library IsNot Nothing Then
								mLibraries.Add(library)
							End If
						End If
					End If
				Next
				' Returns True when a source exists; with no source the function falls through and
				' returns False.
				Return True
			End If
		Finally
			mAggregatesTracker.Enable()
		End Try

	End Function

	''
	''Rebuilds the child sources from the subordinate data objects
	''
	Protected NotOverridable Overrides Sub OnUpdatingSource()

		' Requires a source. Its child list is cleared and rebuilt from the current data objects.
		Dim childSources As SourceCollection = MyBase.Source.Children
		mAggregatesTracker.Disable()
		Try
			' Loading first makes sure mLibraries holds every child before the child sources are
			' cleared; otherwise children never loaded would be missing from the rebuilt list.
			LoadSource(False, True)
			childSources.Clear()
			For Each dataObject As DataObjectBase In GetSubordinantDataObjects()
				Dim childSource As SourceBase = dataObject.Source
				If childSource IsNot Nothing Then
					' Each object updates its own source before being listed. Objects without a
					' source, such as a definition whose empty content made it drop its file, are
					' skipped. The IndexOf check lists a shared source only once.
					dataObject.UpdateSource()
					If childSources.IndexOf(childSource) < 0 Then
						childSources.Add(childSource)
					End If
				End If
			Next
		Finally
			mAggregatesTracker.Enable()
		End Try

	End Sub

	''
	''Instantiates a library given a filesource
	''
	Protected Overridable Function LibraryFactory(ByVal source As SourceBase) As Library

		' The extension is dropped and, under Option Compare Text, the name is compared
		' case-insensitively. A base name matching WbsLibrary.DefaultName in any case therefore
		' gives a WbsLibrary, and any unmatched name gives a plain Library. Each new library
		' inherits the system flag and has Me as its owner.
		Dim fileName As String = Files.TrimExtension(source.Name)
		If fileName = Inflation.InflationLibrary.DefaultName Then
			Return New Inflation.InflationLibrary(source, mIsSystem, Me)
		ElseIf fileName = Methodology.MethodologyLibrary.DefaultName Then
			Return New Methodology.MethodologyLibrary(source, mIsSystem, Me)
		ElseIf fileName = Wbs.WbsLibrary.DefaultName Then
			Return New Wbs.WbsLibrary(source, mIsSystem, Me)
		ElseIf fileName = DefinitionLibrary.DefaultName Then
			Return New DefinitionLibrary(source, mIsSystem, Me)
		Else
			Return New Library(source, mIsSystem, Me)
		End If

	End Function

	''
	''This routine should be overridden in derived classes if a source contains other
	''subordinate sources that are required by the type of object.
	''
	Protected Overridable Function SubordinateSource(ByVal source As SourceBase) As Boolean

		' Case-insensitive match on library.rtf: the file becomes the definition's source and is
		' kept out of the child libraries. Any other source returns False.
		If source.Type = SourceTypeEnum.file AndAlso _
		  source.Name = "library.rtf" Then
			mDefinition.Source = source
			Return True
		End If

	End Function

	''
	''Returns the data objects whose sources are children of the library source
	''
	Protected Overridable Function GetSubordinantDataObjects() As ICollection

		' Lists the current children plus the definition. The source changes made below apply to
		' these same objects, so the caller sees them.
		Dim dataObjects As New ArrayList(mLibraries)
		dataObjects.Add(mDefinition)
		Dim librarySource As SourceBase = Source

		If TypeOf librarySource Is FileSource Then
			' The source repair below runs only when this library is a folder or package on a file
			' source.
			If librarySource.Type = SourceTypeEnum.folder OrElse librarySource.Type = SourceTypeEnum.package Then
				Dim folderSource As FileSource = DirectCast(librarySource, FileSource)

				For Each library As Library In mLibraries
					' A child with no source, or whose source name differs from its Name
					' case-insensitively, gets a folder opened under its encoded name, so a
					' renamed library is stored under the new name.
					If library.Source Is Nothing OrElse library.Source.Name <> library.Name Then
						library.Source = DirectCast(folderSource.Open(Files.EncodeName(library.Name), SourceTypeEnum.folder), SourceBase)
					End If
				Next

				' A library.rtf file is opened only for non-empty content. Once the content is
				' empty, the file is removed from the folder's children and the definition loses
				' its source.
				If mDefinition.Source Is Nothing AndAlso mDefinition.Content IsNot Nothing AndAlso mDefinition.Content.Length > 0 Then
					mDefinition.Source = DirectCast(folderSource.Open("library.rtf", SourceTypeEnum.file), SourceBase)
				ElseIf mDefinition.Source IsNot Nothing Then
					If mDefinition.Content Is Nothing OrElse mDefinition.Content.Length = 0 Then
						folderSource.Children.Remove(mDefinition.Source)
						mDefinition.Source = Nothing
					End If
				End If
			End If
		End If

		Return dataObjects

	End Function

	''
	''Returns True if the given file source does not lie in the folder of this library
	''
	Protected Function IsFileLibraryDifferent(ByVal fileSource As SourceBase) As Boolean

		' True only when this library is a folder or package on a file source and the given source
		' is a file whose Path differs, case-insensitively, from the folder's FullName. Every
		' other combination returns False.
		Dim definitionSource As FileSource
		Dim librarySource As FileSource

		If MyBase.Source IsNot Nothing AndAlso TypeOf MyBase.Source Is FileSource Then
			If MyBase.Source.Type = SourceTypeEnum.folder OrElse MyBase.Source.Type = SourceTypeEnum.package Then
				librarySource = DirectCast(MyBase.Source, FileSource)
			End If
		End If

		If fileSource IsNot Nothing AndAlso TypeOf fileSource Is FileSource AndAlso fileSource.Type = SourceTypeEnum.file Then
			definitionSource = DirectCast(fileSource, FileSource)
		End If

		If librarySource IsNot Nothing AndAlso definitionSource IsNot Nothing AndAlso definitionSource.Path <> librarySource.FullName Then
			Return True
		End If

		Return False

	End Function

#End Region

#End Region 'Instance Methods

End Class
