' Models a WBS library as one library.wbs file plus a collection of expansion sets keyed by Id,
' each set stored in its own .expansions source. SubordinateSource routes each source it is given
' to the WBS file or to a new expansion set. GetSubordinantDataObjects returns the file and the
' sets, and reopens their sources inside the library directory where needed. Every constructor
' registers the file and the set collection with the aggregates tracker. Property getters call
' LoadSource first, and Sign pushes one signing key down to the file and to every set.
Option Compare Text

Imports Aceit = WeldeMex.Aceit
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Workspace
Imports System.Runtime.InteropServices

  Namespace Wbs
  ''' <summary>
  ''' Class that represents a WBS library.
  ''' </summary>
  ''' <remarks>
  ''' A WBS library manages a local library.wbs file, and a set of zero or more
  ''' expansions sets. An expansion set is actually implemented as a separate
  ''' library file.
  ''' </remarks>
  <Guid("031C07D3-CAB9-4F6F-96AD-010BFCE571C9"), _
  ComVisible(True)> _
  Public Class WbsLibrary
    Inherits Library
    Implements IWbsLibrary

    ''' <summary>
    ''' Name used by the parameterless constructor and by the system constructors that take no name.
    ''' </summary>
    Friend Shared ReadOnly DefaultName As String = "WBS"

#Region " Shared Methods "

    ''' <summary>
    ''' These overloads differ only in their defaults, a depth of -1 and no ancestor search unless
    ''' given, and every result is limited to WbsLibrary instances.
    ''' </summary>
    Public Shared Function GetLibraries(ByVal librariesProvider As ILibrariesProvider) As LibraryCollection
      Return New LibraryCollection(librariesProvider, -1, False, GetType(WbsLibrary))
    End Function ' GetLibraries

    Public Shared Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, ByVal searchAncestors As Boolean) As LibraryCollection
      Return New LibraryCollection(librariesProvider, -1, searchAncestors, GetType(WbsLibrary))
    End Function ' GetLibraries

    Public Shared Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer) As LibraryCollection
      Return New LibraryCollection(librariesProvider, toDepth, False, GetType(WbsLibrary))
    End Function ' GetLibraries

    Public Shared Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As LibraryCollection
      Return New LibraryCollection(librariesProvider, toDepth, searchAncestors, GetType(WbsLibrary))
    End Function ' GetLibraries

#End Region ' Shared Methods

#Region " Constructors "

    Public Sub New()
      MyClass.New(DefaultName)
    End Sub

    Public Sub New(wbsLibrary As WbsLibrary)
      MyClass.New(wbsLibrary, Nothing)
    End Sub ' New

    ''' <summary>
    ''' The base copy runs first, then the field initializers create an empty WbsFile and set
    ''' collection, which are filled from the source library before they are registered with the
    ''' tracker.
    ''' </summary>
    Public Sub New(wbsLibrary As WbsLibrary, owner As Object)
      MyBase.New(wbsLibrary, owner)

      ' Copy leaves the new WBS file flagged as modified.
      mWbsFile.Copy(wbsLibrary.mWbsFile)

      ' Reading ExpansionSets loads the source library first. Each set is cloned with this library
      ' as owner and keyed by its Id, and Nothing entries or clones that come back as Nothing are
      ' skipped.
      For Each expSet As ExpansionSet In wbsLibrary.ExpansionSets
        If expSet IsNot Nothing Then
          Dim newExpSet As ExpansionSet = expSet.Clone(Me)
          If newExpSet IsNot Nothing Then
            mExpansionSets.Add(newExpSet.Id, newExpSet)
          End If
        End If
      Next

      ' Registration lets the tracker follow changes in the WBS file and in the set collection.
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)

    End Sub ' New

    ''' <summary>
    ''' Instance field initializers run right after MyBase.New, so mWbsFile and mExpansionSets
    ''' already exist when they are registered here. Constructors that chain through MyClass.New get
    ''' them in the target constructor.
    ''' </summary>
    Public Sub New(name As String)
      MyBase.New(name)
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)
    End Sub ' New

    Public Sub New(name As String, owner As Object)
      MyBase.New(name, owner)
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)
    End Sub ' New

    Public Sub New(source As SourceBase)
      MyBase.New(source)

      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)

    End Sub ' New

    Friend Sub New(isSystem As Boolean)
      MyBase.New(DefaultName, isSystem)
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)
    End Sub ' New

    Friend Sub New(isSystem As Boolean, owner As Object)
      MyBase.New(DefaultName, isSystem, owner)
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)
    End Sub

    Friend Sub New(name As String, isSystem As Boolean)
      MyBase.New(name, isSystem)
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)
    End Sub ' New

    Friend Sub New(name As String, isSystem As Boolean, owner As Object)
      MyBase.New(name, isSystem, owner)
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)
    End Sub ' New

    Friend Sub New(source As SourceBase, isSystem As Boolean)
      MyBase.New(source, isSystem)
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)
    End Sub ' New

    Friend Sub New(source As SourceBase, isSystem As Boolean, parent As Object)
      MyBase.New(source, isSystem, parent)
      AggregatesTracker.AddAggregates(mWbsFile)
      AggregatesTracker.AddAggregates(mExpansionSets)
    End Sub ' New

#End Region ' Constructors

#Region " Members "

    ''' <summary>
    ''' Created during construction with this library as its owner.
    ''' </summary>
    Private mWbsFile As New WbsFile(Me)
    ''' <summary>
    ''' Keyed by expansion-set Id, which matches the keys used by Add in SubordinateSource and in
    ''' the copy constructor.
    ''' </summary>
    Private mExpansionSets As New ExpansionSetCollection

#End Region ' Members

#Region " Properties "

    Public ReadOnly Property ExpansionSets() As ExpansionSetCollection
      Get
        LoadSource()
        Return mExpansionSets
      End Get
    End Property ' ExpansionSets

    Public ReadOnly Property Expansions() As ExpansionCollection Implements IWbsLibrary.Expansions
      Get
        LoadSource()
        Return mWbsFile.Expansions
      End Get
    End Property ' Expansions

    Public ReadOnly Property Variables() As VariableCollection
      Get
        LoadSource()
        Return mWbsFile.Variables
      End Get
    End Property

    Public ReadOnly Property Phases() As PhaseCollection Implements IWbsLibrary.Phases
      Get
        LoadSource()
        Return mWbsFile.Phases
      End Get
    End Property ' Phases

    Public ReadOnly Property Subjects() As SubjectCollection Implements IWbsLibrary.Subjects
      Get
        LoadSource()
        Return mWbsFile.Subjects
      End Get
    End Property ' Subjects

    ''' <summary>
    ''' Overridden only to bind the inherited value to IWbsLibrary.IsModified.
    ''' </summary>
    Public Overrides ReadOnly Property IsModified() As Boolean Implements IWbsLibrary.IsModified
      Get
        Return MyBase.IsModified
      End Get
    End Property ' IsModified

#End Region ' Properties

#Region " Methods "

    Public Overrides Sub Sign(ByVal signingKey As Cryptography.ISigningKey)
      MyBase.Sign(signingKey)

      If mWbsFile IsNot Nothing Then
        ' A subordinate receives the key only if it has none or has one with a different Id, so an
        ' equal key is left in place. signingKey must not be Nothing once a subordinate already
        ' holds a key, because its Id is read.
        If mWbsFile.SigningKey Is Nothing OrElse _
           (mWbsFile.SigningKey IsNot Nothing AndAlso _
           mWbsFile.SigningKey.Id <> signingKey.Id) Then
          mWbsFile.SigningKey = signingKey
        End If
      End If

      For Each expSet As ExpansionSet In mExpansionSets.Values
        If expSet.SigningKey Is Nothing OrElse _
           (expSet.SigningKey IsNot Nothing AndAlso _
           expSet.SigningKey.Id <> signingKey.Id) Then
          expSet.SigningKey = signingKey
        End If
      Next

    End Sub ' Sign

    Public Overrides Function Clone(ByVal owner As Library) As Library
      Return New WbsLibrary(Me, owner)
    End Function ' Clone

    Protected Overrides Function SubordinateSource(ByVal source As SourceBase) As Boolean
      If MyBase.SubordinateSource(source) Then
        Return True
      End If

      ' The base gets first claim. Under Option Compare Text this test is case-insensitive, so a
      ' source named LIBRARY.WBS also becomes the WBS file's source. Any other unclaimed source
      ' falls through, and the function returns False by default.
      If source IsNot Nothing AndAlso source.Name = "library.wbs" Then
        mWbsFile.Source = source
        Return True
      ElseIf source IsNot Nothing AndAlso Files.GetExtension(source.Name) = "expansions" Then
        ' For a name ending in .expansions, the part before the extension is decoded into the set
        ' Id, and the description output is not used.
        Dim encodedName As String = Files.TrimExtension(source.Name)
        Dim expSetId As String
        Dim description As String = Nothing
        expSetId = Files.DecodeName(encodedName, description)
        mExpansionSets.Add(expSetId, New ExpansionSet(source, expSetId, Me))
        Return True
      End If

    End Function ' SubordinateSource

    Protected Overrides Function LibraryFactory(source As SourceBase) As Library
      ' A source whose base name is definitions becomes a DefinitionLibrary, and every other
      ' nested source becomes a child WbsLibrary. Both inherit this library's IsSystem flag and
      ' take it as their parent.
      If Files.TrimExtension(source.Name) = "definitions" Then
        Return New DefinitionLibrary(source, IsSystem, Me)
      End If

      Return New WbsLibrary(source, IsSystem, Me)
    End Function ' LibraryFactory

    Protected Overrides Function GetSubordinantDataObjects() As System.Collections.ICollection
      ' Starts from the base list, then adds the WBS file and every expansion set.
      Dim dataObjects As New ArrayList(MyBase.GetSubordinantDataObjects())

      dataObjects.Add(mWbsFile)
      dataObjects.AddRange(mExpansionSets.Values)

      Dim librarySource As SourceBase = Source
      ' Subordinates get sources inside the library only when that library is a file source of
      ' directory or executable type; otherwise their existing sources are left as they are.
      If TypeOf librarySource Is FileSource AndAlso _
         (librarySource.Type = SourceTypeEnum.Directory OrElse _
          librarySource.Type = SourceTypeEnum.Executable) Then

        Dim dirSource As FileSource = DirectCast(librarySource, FileSource)
        If mWbsFile IsNot Nothing Then
          ' A missing source, or one that IsFileLibraryDifferent flags, is replaced by library.wbs
          ' opened in the library directory.
          If mWbsFile.Source Is Nothing OrElse _
             IsFileLibraryDifferent(mWbsFile.Source) Then
            mWbsFile.Source = dirSource.Open("library.wbs", SourceTypeEnum.TextFile)
          End If
        End If

        For Each expSet As ExpansionSet In mExpansionSets.Values
          If expSet.Source Is Nothing OrElse _
             IsFileLibraryDifferent(expSet.Source) Then
            ' Set files are named with EncodeName from the Id and the expansions extension, the
            ' same extension that SubordinateSource recognizes and decodes when loading.
            expSet.Source = dirSource.Open(Files.EncodeName(expSet.Id, "expansions"), SourceTypeEnum.TextFile)
          End If
        Next


      End If

      Return dataObjects
    End Function ' GetSubordinantDataObjects

#End Region ' Methods

  End Class ' WbsLibrary
  End Namespace
