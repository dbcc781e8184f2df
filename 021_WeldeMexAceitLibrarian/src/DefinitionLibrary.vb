' A library that owns a DefinitionCollection and maps each definition to an rtf entry of a
' file-backed source. SubordinateSource turns each rtf source offered to it into a new Definition
' keyed by the decoded name. GetSubordinantDataObjects gives definitions a file source named from
' their encoded keyword where needed. The Definitions property loads the source before returning
' the collection.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Collections
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Workspace

<Guid("7A5076D9-0A69-48F2-A3C8-921FFBB02E88")> _
<ComVisible(True)> _
Public Class DefinitionLibrary
  Inherits Library
  Implements IDefinitionLibrary, ILibrary

#Region " FIELDS "

  Private mDefinitions As New DefinitionCollection

#End Region

#Region " CONSTRUCTORS "

  ''' <summary>
  ''' The same text appears as a literal in DefinitionCollection's child-library lookup, so the two
  ''' must change together.
  ''' </summary>
  Friend Shared ReadOnly DefaultName As String = "Definitions"

  Public Sub New()
    MyBase.New(DefaultName)
  End Sub

  Public Sub New(ByVal definitionLibrary As DefinitionLibrary)
    Me.New(definitionLibrary, Nothing)
  End Sub

  ''' <summary>
  ''' Every non-null definition is cloned, so edits in the copy do not reach the original, and the
  ''' clones receive no source. Reading definitionLibrary.Definitions loads the original's source
  ''' first.
  ''' </summary>
  Public Sub New(ByVal definitionLibrary As DefinitionLibrary, ByVal owner As Object)
    MyBase.New(definitionLibrary, owner)

    For Each definition As Definition In definitionLibrary.Definitions
      If definition IsNot Nothing Then mDefinitions.Add(definition.Clone)
    Next
  End Sub

  Public Sub New(ByVal name As String)
    MyBase.New(name)
  End Sub

  Public Sub New(ByVal name As String, ByVal owner As Object)
    MyBase.New(name, owner)
  End Sub

  Public Sub New(ByVal source As SourceBase)
    MyBase.New(source)
  End Sub

  Friend Sub New(ByVal isSystem As Boolean)
    MyBase.New(DefaultName, isSystem)
  End Sub

  Friend Sub New(ByVal isSystem As Boolean, ByVal owner As Object)
    MyBase.New(DefaultName, isSystem, owner)
  End Sub

  Friend Sub New(ByVal name As String, ByVal isSystem As Boolean)
    MyBase.New(name, isSystem)
  End Sub

  Friend Sub New(ByVal name As String, ByVal isSystem As Boolean, ByVal owner As Object)
    MyBase.New(name, isSystem, owner)
  End Sub

  Friend Sub New(ByVal source As SourceBase, ByVal isSystem As Boolean)
    MyBase.New(source, isSystem)
  End Sub

  Friend Sub New(ByVal source As SourceBase, ByVal isSystem As Boolean, ByVal parent As Object)
    MyBase.New(source, isSystem, parent)
  End Sub

#End Region

#Region " PROPERTIES "

  Public ReadOnly Property Definitions() As DefinitionCollection Implements IDefinitionLibrary.Definitions
    Get
      LoadSource()
      Return mDefinitions
    End Get
  End Property

  Public Overloads Property Source() As SourceBase Implements ILibrary.Source
    Get
      Return MyBase.Source
    End Get

    Set(ByVal value As SourceBase)
      MyBase.Source = value
    End Set
  End Property

#End Region

#Region " CLONING "

  Public Overrides Function Clone(ByVal owner As Library) As Library
    Return New DefinitionLibrary(Me, owner)
  End Function

#End Region

#Region " FILE SOURCES "

  Protected Overrides Function LibraryFactory(ByVal source As SourceBase) As Library
    ' Child libraries built from sources inherit this library's system flag and get this library
    ' as their parent.
    Return New DefinitionLibrary(source, IsSystem, Me)
  End Function

  ''' <summary>
  ''' The base class gets the first chance. Only sources it declines are checked for an rtf
  ''' extension, which is matched case-insensitively under Option Compare Text. Any other source
  ''' returns False.
  ''' </summary>
  Protected Overrides Function SubordinateSource(ByVal source As SourceBase) As Boolean
    If MyBase.SubordinateSource(source) Then Return True

    If source IsNot Nothing Then
      Select Case Files.GetExtension(source.Name)
        Case "rtf"
          ' add definition source
          mDefinitions.Add(New Definition(Files.DecodeName(source.Name), source))
          Return True
      End Select
    End If
  End Function

  ''' <summary>
  ''' Returns the base objects plus every definition. For a directory or library file source, it
  ''' also re-points each definition whose source is Nothing, or for which IsFileLibraryDifferent is
  ''' true, at an entry opened by its encoded keyword with an rtf extension. mDefinitions is read
  ''' directly, so this does not call LoadSource.
  ''' </summary>
  Protected Overrides Function GetSubordinantDataObjects() As ICollection
    Dim dataObjects As New ArrayList(MyBase.GetSubordinantDataObjects)
    dataObjects.AddRange(mDefinitions)

    Dim fileSource As FileSource = TryCast(Source, FileSource)
    If fileSource IsNot Nothing Then
      If fileSource.Type = SourceTypeEnum.Directory OrElse fileSource.Type = SourceTypeEnum.Library Then
        For Each definition As Definition In mDefinitions
          If definition.Source Is Nothing OrElse IsFileLibraryDifferent(definition.Source) Then
            ' update definition source
            definition.Source = fileSource.Open(Files.EncodeName(definition.Keyword, "rtf"))
          End If
        Next
      End If
    End If

    Return dataObjects
  End Function

#End Region

End Class
