' The interfaces that this part's classes implement, as their Implements clauses name them.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.Environment
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Files
Imports WeldeMex.Aceit.Util.Progress
Imports WeldeMex.Aceit.Util.Runtime
Imports WeldeMex.Aceit.Util.Strings
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Workspace


''' <summary>Implemented by AceitLibrarian.</summary>
Public Interface IAceitLibrarian
    ReadOnly Property Packager() As Packager
    ReadOnly Property Libraries() As LibraryCollection
    Property SystemLibrariesPath() As String
    Property UserLibrariesPath() As String
    Property CustomSharedPath() As String
    Sub Initialize(ByVal packager As Packager)
    Function IsSystemSource(ByVal source As SourceBase) As Boolean
    Function GetDefinitions(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As DefinitionCollection
End Interface

''' <summary>Implemented by Definition.</summary>
Public Interface IDefinition
    Property Keyword() As String
    Property Content() As String
End Interface

''' <summary>Implemented by DefinitionCollection.</summary>
Public Interface IDefinitionCollection
End Interface

''' <summary>Implemented by DefinitionLibrary.</summary>
Public Interface IDefinitionLibrary
    ReadOnly Property Definitions() As DefinitionCollection
End Interface

''' <summary>Implemented by Library.</summary>
Public Interface IHasSource
    Property Source() As SourceBase
End Interface

''' <summary>Implemented by AceitLibrarian.</summary>
Public Interface ILibrariesProvider
    ReadOnly Property Libraries() As LibraryCollection
End Interface

''' <summary>Implemented by DefinitionLibrary.</summary>
Public Interface ILibrary
    Property Source() As SourceBase
    ReadOnly Property IsSystem() As Boolean
    Property Name() As String
    ReadOnly Property Owner() As Object
    ReadOnly Property Libraries() As LibraryCollection
    Sub Sign(ByVal signingKey As ISigningKey)
End Interface

''' <summary>Implemented by LibraryCollection.</summary>
Public Interface ILibraryCollection
    ReadOnly Property Item(ByVal index As Integer) As Library
    ReadOnly Property Count() As Integer
End Interface

''' <summary>Implemented by Definition.</summary>
Public Interface IUniqueIdentifier
    Property Value() As String
End Interface
''' <summary>An item's description (CERs, variables, appropriation and discount sets).</summary>
Public Interface IDescription
    Property Value() As String
End Interface

''' <summary>The keyword of the definition an item refers to (CERs, variables).</summary>
Public Interface IDefinitionKeyword
    Property Value() As String
End Interface

''' <summary>Implemented by Inflation.</summary>
Public Interface IRevision
    Property Value() As Date
End Interface
