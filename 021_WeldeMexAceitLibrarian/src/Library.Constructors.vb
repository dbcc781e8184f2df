Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Workspace

''' <summary>
''' How a library is made: empty and named, on a source (a folder or package, whose name it takes),
''' or as a copy of another library.
''' </summary>
Partial Public Class Library

	Public Sub New()
		MyBase.New()
		Initialize()
	End Sub

	Public Sub New(ByVal name As String)
		Me.New()
		mName = name
	End Sub

	Public Sub New(ByVal name As String, ByVal owner As Object)
		Me.New(name)
		mOwner = owner
	End Sub

	''' <summary>A library kept in source, named after it (decoded, without extension).</summary>
	Public Sub New(ByVal source As SourceBase)
		MyBase.New(source)
		Initialize()
		If source IsNot Nothing Then
			Dim extension As String = Nothing
			mName = Util.Files.DecodeName(source.Name, extension)
		End If
	End Sub

	''' <summary>
	''' A copy of library owned by owner: its name, system flag, definition and child libraries
	''' (cloned). The copy has no source of its own yet.
	''' </summary>
	Public Sub New(ByVal library As Library, ByVal owner As Object)
		Me.New(library.Name, owner)
		mIsSystem = library.IsSystem
		mDefinition.Copy(library.Definition)
		For Each child As Library In library.Libraries
			mLibraries.Add(child.Clone(Me))
		Next
	End Sub

	Private Sub Initialize()
		mLibraries = New LibraryCollection()
		mDefinition = New Definition()
		mPropertiesTracker = New PropertiesTracker(Me, AddressOf OnModified)
		mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mLibraries, mDefinition)
	End Sub

End Class
