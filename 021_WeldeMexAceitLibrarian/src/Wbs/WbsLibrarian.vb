' Exposes the WBS library and collection lookups to COM under a fixed class GUID through the
' IWbsLibrarian interface. Every method takes the same three arguments: a libraries provider, a
' search depth and whether to search ancestors. Each passes them unchanged to
' WbsLibrary.GetLibraries or to a collection constructor, so every call builds a new result.
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Workspace

  Namespace Wbs
  ''' <summary>
  ''' Class used to provide access to the Librarian.Wbs classes via COM.
  ''' </summary>
  <Guid("5666ED8C-1C17-4EB0-B37E-A0B6764B1D1B"), _
  ComVisible(True)> _
  Public Class WbsLibrarian
    Implements IWbsLibrarian

    Public Function GetWbsLibraries(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As LibraryCollection Implements IWbsLibrarian.GetWbsLibraries
      ' Uses the four-argument overload, which limits the returned collection to WbsLibrary
      ' instances.
      Return WbsLibrary.GetLibraries(librariesProvider, toDepth, searchAncestors)
    End Function ' GetWbsLibraries

    Public Function GetExpansionSets(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As ExpansionSetCollection Implements IWbsLibrarian.GetExpansionSets
      Return New ExpansionSetCollection(librariesProvider, toDepth, searchAncestors)
    End Function ' GetExpansionSets

    Public Function GetVariables(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As VariableCollection Implements IWbsLibrarian.GetVariables
      Return New VariableCollection(librariesProvider, toDepth, searchAncestors)
    End Function ' GetVariables

    Public Function GetPhases(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As PhaseCollection Implements IWbsLibrarian.GetPhases
      Return New PhaseCollection(librariesProvider, toDepth, searchAncestors)
    End Function ' GetPhases

    Public Function GetSubjects(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As SubjectCollection Implements IWbsLibrarian.GetSubjects
      Return New SubjectCollection(librariesProvider, toDepth, searchAncestors)
    End Function ' GetSubjects

  End Class ' WbsLibrarian
End Namespace
