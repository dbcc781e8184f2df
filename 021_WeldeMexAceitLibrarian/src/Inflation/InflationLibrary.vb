' Library that holds appropriation sets and discount sets in one InflationSetCollection, finding
' them among its child sources by file extension. SubordinateSource turns each child source named
' with the appropriations or discountrates extension into the matching set.
' GetSubordinantDataObjects returns those sets with their sources re-pointed under this library's
' file location, using the same extensions, so what is written can be read back. Every constructor
' registers the set collection with the base aggregates tracker, and Sign pushes its key down to
' each set. Option Compare Text makes the extension tests case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Workspace

Namespace Inflation
<Guid("D5004A06-7A3B-4DF1-A5F8-F0CB3A2763BD")> _
<ComVisible(True)> _
Public Class InflationLibrary
	Inherits Library
	Implements IInflationLibrary

	Friend Shared ReadOnly DefaultName As String = "Inflation"

	''' <summary>
	''' The overloads differ only in their defaults, toDepth -1 and searchAncestors False when
	''' omitted, and each limits the collection to InflationLibrary libraries.
	''' </summary>
	Shared Shadows Function GetLibraries(ByVal librariesProvider As ILibrariesProvider) As LibraryCollection
		Return New LibraryCollection(librariesProvider, -1, False, GetType(InflationLibrary))
	End Function

	Shared Shadows Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, ByVal searchAncestors As Boolean) As LibraryCollection
		Return New LibraryCollection(librariesProvider, -1, searchAncestors, GetType(InflationLibrary))
	End Function

	Shared Shadows Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer) As LibraryCollection
		Return New LibraryCollection(librariesProvider, toDepth, False, GetType(InflationLibrary))
	End Function

	Shared Shadows Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As LibraryCollection
		Return New LibraryCollection(librariesProvider, toDepth, searchAncestors, GetType(InflationLibrary))
	End Function

#Region " Collection "

	Public Sub New()
		Me.New(DefaultName)
	End Sub

	Public Sub New(ByVal inflationLibrary As InflationLibrary)
		Me.New(inflationLibrary, Nothing)
	End Sub

	''' <summary>
	''' Copies each set by its concrete type and makes this library its owner; a set that is neither
	''' an AppropriationSet nor a DiscountSet is not copied.
	''' </summary>
	Public Sub New(ByVal inflationLibrary As InflationLibrary, ByVal owner As Object)
		MyBase.New(inflationLibrary, owner)

		' Copy the inflation and discount sets
		For Each infSet As InflationSet In inflationLibrary.InflationSets()
			If (TypeOf infSet Is AppropriationSet) Then
				mInflationSets.Add(New AppropriationSet(CType(infSet, AppropriationSet), Me))
			ElseIf (TypeOf infSet Is DiscountSet) Then
				mInflationSets.Add(New DiscountSet(CType(infSet, DiscountSet), Me))
			End If
		Next

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub


	''' <summary>
	''' The mInflationSets initializer has already run after the base constructor call, so the
	''' collection registered here is an empty, non-Nothing collection.
	''' </summary>
	Public Sub New(ByVal name As String)
		MyBase.New(name)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

	Public Sub New(ByVal name As String, ByVal owner As Object)
		MyBase.New(name, owner)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

	Public Sub New(ByVal source As SourceBase)
		MyBase.New(source)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

	Friend Sub New(ByVal isSystem As Boolean)
		MyBase.New(DefaultName, isSystem)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

	Friend Sub New(ByVal isSystem As Boolean, ByVal owner As Object)
		MyBase.New(DefaultName, isSystem, owner)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

	Friend Sub New(ByVal name As String, ByVal isSystem As Boolean)
		MyBase.new(name, isSystem)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

	Friend Sub New(ByVal name As String, ByVal isSystem As Boolean, ByVal owner As Object)
		MyBase.New(name, isSystem, owner)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

	Friend Sub New(ByVal source As SourceBase, ByVal isSystem As Boolean)
		MyBase.New(source, isSystem)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

	Friend Sub New(ByVal source As SourceBase, ByVal isSystem As Boolean, ByVal parent As Object)
		MyBase.New(source, isSystem, parent)

		' Aggregates
		MyBase.AggregatesTracker.AddAggregates(mInflationSets)
	End Sub

#End Region
#Region " Classes "

	Public ReadOnly Property InflationSets() As InflationSetCollection Implements IInflationLibrary.InflationSets
		Get
			' LoadSource runs first so that sets found under the source are present before the
			' collection is returned.
			Me.LoadSource()
			Return mInflationSets
		End Get
	End Property
	''' <summary>
	''' Filled by SubordinateSource or by the copy constructor, and read by Sign and
	''' GetSubordinantDataObjects.
	''' </summary>
	Protected mInflationSets As InflationSetCollection = New InflationSetCollection()

	Public Overrides ReadOnly Property IsModified() As Boolean Implements IInflationLibrary.IsModified
		Get
			Return MyBase.IsModified
		End Get
	End Property

	Private Property IInflationLibrary_Name() As String Implements IInflationLibrary.Name
		Get
			Return MyBase.Name
		End Get
		Set(ByVal value As String)
			MyBase.Name = value
		End Set
	End Property

	Private ReadOnly Property IInflationLibrary_Libraries() As LibraryCollection Implements IInflationLibrary.Libraries
		Get
			Return MyBase.Libraries
		End Get
	End Property

#End Region

	''' <summary>
	''' Sets are compared by key Id rather than by object, so a set that already holds a key with
	''' the same Id keeps it.
	''' </summary>
	Public Overrides Sub Sign(ByVal signingKey As Util.Cryptography.ISigningKey)
		MyBase.Sign(signingKey)

		' Set SigningKeys for inflation and discount sets to force them to distribute the same key
		For Each InflationSet As InflationSet In mInflationSets
			If (InflationSet.SigningKey Is Nothing) OrElse (InflationSet.SigningKey.Id <> signingKey.Id) Then InflationSet.SigningKey = signingKey
		Next
	End Sub

#Region " Clone, LibraryFactory, SubordinantSource, GetSubordinantDataObjects "

	Public Overrides Function Clone(ByVal owner As Library) As Library
		Return New InflationLibrary(Me, owner)
	End Function

	''' <summary>
	''' Child libraries built from sources take this library's IsSystem flag and have this library
	''' as their parent.
	''' </summary>
	Protected Overrides Function LibraryFactory(ByVal source As SourceBase) As Library
		Return New InflationLibrary(source, Me.IsSystem, Me)
	End Function

	''' <summary>
	''' Returns True when the source is claimed, first by the base class and then by extension; any
	''' other extension, or a Nothing source, gives the default False. A source with the
	''' discountrates extension becomes a DiscountSet named by its decoded file name.
	''' </summary>
	Protected Overrides Function SubordinateSource(ByVal source As SourceBase) As Boolean
		' See if the base class knows what to do with this source.
		If MyBase.SubordinateSource(source) Then Return True

		Dim unencodedName As String
		If (source IsNot Nothing) Then
			If (Util.Files.GetExtension(source.Name) = "appropriations") Then
				mInflationSets.Add(New AppropriationSet(Util.Files.DecodeName(source.Name, unencodedName), source, Me))
				Return True
			ElseIf (Util.Files.GetExtension(source.Name) = "discountrates") Then
				mInflationSets.Add(New DiscountSet(Util.Files.DecodeName(source.Name, unencodedName), source, Me))
				Return True
			End If
		End If
	End Function

	''' <summary>
	''' Gathers the base's objects plus every set. For File or PathTypePair sources, it then opens a
	''' new path under this library for each set that has no source, or whose source
	''' IsFileLibraryDifferent flags. That path encodes the set's name with the extension
	''' SubordinateSource recognizes, so a later load finds the set again.
	''' </summary>
	Protected Overrides Function GetSubordinantDataObjects() As System.Collections.ICollection

		' Add the other data objects
		Dim subordinantDOs As New ArrayList(MyBase.GetSubordinantDataObjects)
		subordinantDOs.AddRange(mInflationSets)

		' If the source for this file library is a FileSource, updated subordinant desendent DOs' sources to ensure it reflects the path of its parent
		If (TypeOf MyBase.Source Is FileSource) Then
			' Location of the file parent (the folder)
			Dim sourceType As SourceTypeEnum = MyBase.Source.Type
			If (sourceType = SourceTypeEnum.File) OrElse (sourceType = SourceTypeEnum.PathTypePair) Then
				Dim fileLibrarySource As FileSource = DirectCast(MyBase.Source, FileSource)

				For Each infSet As InflationSet In mInflationSets
					If (infSet.Source Is Nothing) OrElse IsFileLibraryDifferent(infSet.Source) Then
						If (TypeOf infSet Is AppropriationSet) Then
							infSet.Source = fileLibrarySource.Open(Util.Files.EncodeName(infSet.Name, "appropriations"), SourceTypeEnum.Path)
						ElseIf (TypeOf infSet Is DiscountSet) Then
							infSet.Source = fileLibrarySource.Open(Util.Files.EncodeName(infSet.Name, "discountrates"), SourceTypeEnum.Path)
						End If
					End If
				Next
			End If
		End If

		' Return the collection of subordinate data objects
		Return subordinantDOs
	End Function

#End Region
End Class
End Namespace
