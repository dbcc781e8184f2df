' Typed list of Definition objects that can be filled from a libraries provider. The
' provider-taking constructors pass Library.GetItems a depth, an ancestor-search flag and two
' shared delegates. GetDefinitionLibrary picks the library to read from, and GetDefinitions pulls
' that library's Definitions collection. Option Compare Text makes the string comparisons here
' ignore case, including Find and the library name check.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Collections
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Collections

<Guid("35E58FA0-6226-4B83-B660-10F9ED81C52C")> _
<ComVisible(True)> _
Public Class DefinitionCollection
  Inherits GenericCollection(Of Definition)
  Implements IDefinitionCollection

#Region " DESIGN NOTES "
#End Region

#Region " LIBRARIAN DELEGATES "

  ''' <summary>
  ''' Returns the Definitions of a DefinitionLibrary, and Nothing for any other library or for
  ''' Nothing.
  ''' </summary>
  Private Shared Function GetDefinitions(ByVal library As Library) As ICollection
    If TypeOf library Is DefinitionLibrary Then Return DirectCast(library, DefinitionLibrary).Definitions
  End Function

  ''' <summary>
  ''' A DefinitionLibrary is used as it is. Otherwise the first direct child that is a
  ''' DefinitionLibrary named Definitions, in any case, is returned. The result is Nothing when no
  ''' child matches or when library is Nothing.
  ''' </summary>
  Private Shared Function GetDefinitionLibrary(ByVal library As Library) As Library
    If TypeOf library Is DefinitionLibrary Then Return library

    If library IsNot Nothing Then
      For Each subLibrary As Library In library.Libraries
        If TypeOf subLibrary Is DefinitionLibrary AndAlso subLibrary.Name = "Definitions" Then Return subLibrary
      Next
    End If
  End Function

#End Region

#Region " CONSTRUCTORS "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal items As IEnumerable)
    MyBase.New(items)
  End Sub

  ''' <summary>
  ''' The four provider overloads differ only in the depth and ancestor flag passed to GetItems.
  ''' Omitted values default to -1 and False.
  ''' </summary>
  Public Sub New(ByVal librariesProvider As ILibrariesProvider)
    MyBase.New(Library.GetItems(librariesProvider, -1, False, AddressOf GetDefinitions, AddressOf GetDefinitionLibrary))
  End Sub

  Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal searchAncestors As Boolean)
    MyBase.New(Library.GetItems(librariesProvider, -1, searchAncestors, AddressOf GetDefinitions, AddressOf GetDefinitionLibrary))
  End Sub

  Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer)
    MyBase.New(Library.GetItems(librariesProvider, toDepth, False, AddressOf GetDefinitions, AddressOf GetDefinitionLibrary))
  End Sub

  Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean)
    MyBase.New(Library.GetItems(librariesProvider, toDepth, searchAncestors, AddressOf GetDefinitions, AddressOf GetDefinitionLibrary))
  End Sub

#End Region

#Region " PROPERTIES "

  Default Public Overloads Overrides ReadOnly Property Item(ByVal index As Integer) As Definition
    Get
      Return MyBase.Item(index)
    End Get
  End Property

  Public Overloads Overrides ReadOnly Property Count() As Integer
    Get
      Return MyBase.Count
    End Get
  End Property

#End Region

#Region " METHODS "

  ''' <summary>The definition of that keyword (case ignored), or Nothing.</summary>
  Public Overloads Function Find(ByVal keyword As String) As Definition
    ' A linear scan that returns the first match in collection order, so when keywords are
    ' duplicated the later entries are never found.
    For Each definition As Definition In Me
      If definition.Keyword = keyword Then Return definition
    Next
    Return Nothing
  End Function

#End Region

End Class
