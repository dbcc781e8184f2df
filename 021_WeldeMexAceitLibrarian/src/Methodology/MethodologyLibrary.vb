' A Library whose own content is one MethodologyFile holding its CERs. Every constructor that does
' not chain to another registers that file with the aggregates tracker, so edits to the file show
' in the library's IsModified. Child sources become DefinitionLibrary or nested MethodologyLibrary
' objects, and a source named library.methodology is claimed as the file's source. For directory
' or archive libraries, the file's source is opened from inside the library when needed. Signing
' the library also hands the key to the file. Option Compare Text makes the name tests
' case-insensitive.
Option Compare Text
Imports System
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Workspace


Namespace Methodology
<Guid("5002E14D-8D97-45D5-991B-7B4F234B26DC")> _
<ComVisible(True)> _
Public Class MethodologyLibrary
	Inherits Library
	Implements IMethodologyLibrary

	' **************************************************************************************
	' Constants
	' **************************************************************************************
	Friend Shared ReadOnly DefaultName As String = "Methodology"

	' **************************************************************************************
	' Methods
	' **************************************************************************************
	' Resolves the child type of the given source
	Public Shared Shadows Function GetLibraries(ByVal librariesProvider As ILibrariesProvider) As LibraryCollection
		' A missing toDepth is passed as -1 and a missing searchAncestors as False. Every overload
		' restricts the collection to MethodologyLibrary, and Shadows hides the base Library
		' members of the same name.
		Return New LibraryCollection(librariesProvider, -1, False, GetType(MethodologyLibrary))
	End Function

	' Resolves the child type of the given source
	Public Shared Shadows Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, _
														ByVal searchAncestors As Boolean) As LibraryCollection
		Return New LibraryCollection(librariesProvider, -1, searchAncestors, GetType(MethodologyLibrary))
	End Function

	' Resolves the child type of the given source
	Public Shared Shadows Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, _
														ByVal toDepth As Integer) As LibraryCollection
		Return New LibraryCollection(librariesProvider, toDepth, False, GetType(MethodologyLibrary))
	End Function

	' Resolves the child type of the given source
	Public Shared Shadows Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, _
														ByVal toDepth As Integer, _
														ByVal searchAncestors As Boolean) As LibraryCollection
		Return New LibraryCollection(librariesProvider, toDepth, searchAncestors, GetType(MethodologyLibrary))
	End Function


	' **************************************************************************************
	' Fields
	' **************************************************************************************
	Private mMethodologyFile As New MethodologyFile(Me)


	' *********************************************************************************
	' Constructors
	' *********************************************************************************
	Public Sub New()
		' Chains to New(name), which does the tracker registration, so it is not repeated here.
		Me.New(DefaultName)
	End Sub

	Public Sub New(ByVal methodologyLibrary As MethodologyLibrary)
		Me.New(methodologyLibrary, Nothing)
	End Sub

	Public Sub New(ByVal methodologyLibrary As MethodologyLibrary, ByVal owner As Object)
		MyBase.New(methodologyLibrary, owner)

		' Field initializers run after MyBase.New, so mMethodologyFile already exists here. Copy
		' loads the source library's file, replays its XML and marks the copy modified.
		Me.mMethodologyFile.Copy(methodologyLibrary.mMethodologyFile)

		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub

	Public Sub New(ByVal name As String)
		MyBase.New(name)

		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub

	Public Sub New(ByVal name As String, _
				ByVal owner As Object)
		MyBase.New(name, owner)

		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub

	Public Sub New(ByVal source As SourceBase)
		MyBase.New(source)
		
		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub


	' *********************************************************************************
	' Constructors - internal
	' *********************************************************************************
	Friend Sub New(ByVal isSystem As Boolean)
		MyBase.New(DefaultName, isSystem)

		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub

	Friend Sub New(ByVal isSystem As Boolean, _
					ByVal owner As Object)
		MyBase.New(DefaultName, isSystem, owner)

		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub

	Friend Sub New(ByVal name As String, ByVal isSystem As Boolean)
		MyBase.New(name, isSystem)

		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub

	Friend Sub New(ByVal name As String, _
				ByVal isSystem As Boolean, _
				ByVal owner As Object)
		MyBase.New(name, isSystem, owner)

		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub

	Friend Sub New(ByVal source As SourceBase, ByVal isSystem As Boolean)
		MyBase.New(source, isSystem)
		
		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub

	Friend Sub New(ByVal source As SourceBase, ByVal isSystem As Boolean, ByVal parent As Object)
		MyBase.New(source, isSystem, parent)
		
		' Track changes
		Me.AggregatesTracker.AddAggregates(Me.mMethodologyFile)
	End Sub


	' *********************************************************************************
	' IMethodologyLibrary Properties
	' *********************************************************************************
	Public ReadOnly Property Cers As CerCollection
		Get
			Me.LoadSource()
			' The library's source is loaded before the file's Cers, which in turn load the file's
			' own source.
			Return mMethodologyFile.Cers
		End Get
	End Property

	Private ReadOnly Property IMethodologyLibrary_Libraries() As LibraryCollection Implements IMethodologyLibrary.Libraries
		Get
			' Private explicit implementation that exposes the base Libraries through the
			' interface only.
			Return MyBase.Libraries
		End Get
	End Property

	Public Overrides ReadOnly Property IsModified() As Boolean Implements IMethodologyLibrary.IsModified
		Get
			' True when either the library itself or its methodology file has changes.
			If Not MyBase.IsModified AndAlso _
				Not mMethodologyFile.IsModified Then Return False
			Return True
		End Get
	End Property

	

	' *********************************************************************************
	' Methods
	' *********************************************************************************
	Public Overrides Sub Sign(ByVal signingKey As Util.Cryptography.ISigningKey)
		' Sign this library
		MyBase.Sign(signingKey)

		If Me.mMethodologyFile Is Nothing Then Exit Sub

		' The key is replaced only when the file has none or one with a different Id. Re-signing
		' with the same key therefore leaves the file's key object untouched.
		If Me.mMethodologyFile.SigningKey Is Nothing OrElse _
				Me.mMethodologyFile.SigningKey.Id <> signingKey.Id Then
			Me.mMethodologyFile.SigningKey = signingKey
		End If
	End Sub

	Public Overrides Function Clone(ByVal owner As Library) As Library
		Return New MethodologyLibrary(Me, owner)
	End Function

	Protected Overrides Function LibraryFactory(ByVal source As SourceBase) As Library
		' The trimmed name is compared case-insensitively, so a child whose name trims to
		' DEFINITIONS also becomes a DefinitionLibrary. Every child inherits IsSystem and gets
		' this library as parent.
		If Files.TrimExtension(source.Name) = "definitions" Then
			Return New DefinitionLibrary(source, Me.IsSystem, Me)
		Else
			Return New MethodologyLibrary(source, Me.IsSystem, Me)
		End If
	End Function

	Protected Overrides Function SubordinateSource(ByVal source As SourceBase) As Boolean
		' Return if the base class handles it	
		If MyBase.SubordinateSource(source) Then Return True

		' Identify the source
		If source IsNot Nothing AndAlso _
		source.Name = "library.methodology" Then
			' A source named library.methodology, in any case, becomes the file's source and is
			' claimed by returning True. Any other name returns False.
			Me.mMethodologyFile.Source = source
			Return True
		End If

		Return False
	End Function

	Protected Overrides Function GetSubordinantDataObjects() As ICollection
		' The file is added first, so every early return below still includes it.
		Dim dataObjects As New ArrayList(MyBase.GetSubordinantDataObjects())
		dataObjects.Add(Me.mMethodologyFile)

		Dim librarySource As SourceBase = Me.Source
		' Only file sources of Archive or Directory type get the file's source filled in; others
		' return the list as is.
		If Not TypeOf(librarySource) Is FileSource Then Return dataObjects

		If librarySource.Type <> SourceTypeEnum.Archive AndAlso _
			librarySource.Type <> SourceTypeEnum.Directory Then Return dataObjects

		' Propagate the fileSource to resources
		Dim dirSource As FileSource = DirectCast(librarySource, FileSource)

		If Me.mMethodologyFile Is Nothing Then Return dataObjects

		' The file's source is opened as library.methodology inside the library when it has none
		' or when IsFileLibraryDifferent returns True for it.
		If Me.mMethodologyFile.Source Is Nothing OrElse _
			Me.IsFileLibraryDifferent(Me.mMethodologyFile.Source) Then _
			Me.mMethodologyFile.Source = dirSource.Open("library.methodology", SourceTypeEnum.File)

		Return dataObjects
	End Function

End Class
End Namespace
