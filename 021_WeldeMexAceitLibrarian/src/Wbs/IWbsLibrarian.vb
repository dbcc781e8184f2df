Option Strict On
Option Explicit On
Option Infer On

Imports WeldeMex.Aceit.Packager

Imports System.Runtime.InteropServices
Namespace Wbs
''' <summary>
''' Dual COM entry point for WBS library content. Every retrieval method takes the same three
''' arguments with the same meaning: the provider to search, the depth, and whether to include
''' ancestor locations. Callers can therefore reuse one set of arguments for libraries, expansion
''' sets, phases, subjects and variables, and a new method should follow the same pattern.
''' Early-bound COM clients call members of a dual interface by vtable slot. Members must not be
''' reordered, removed or inserted before existing ones, and any change to the layout needs a new
''' Guid.
''' </summary>
<ComVisible(True),
	Guid("4E730D8B-847C-45C0-88E0-DFC76E9F8FD7"),
	InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IWbsLibrarian

      ''' <summary>
    ''' Retrieves the wbs libraries contained in the provided LibrariesProvider.
    ''' </summary>
    ''' 
    ''' <param name="LibrariesProvider">The package containing the libraries of interest.</param>
    ''' <param name="ToDepth">The number of levels down that the search for libraries should proceed, starting with one representing
    ''' libraries found in the srop subfolders or corresponding location within the LibrariesProvider.</param>
    ''' <parm name="SearchAncestors">Specifies whether libraries found in folders or corresponding locations that are ancestors
    ''' to the folder or location represening the LibrariesProvider are also to be retrieved.</parm>
    ''' 
    ''' <returns>A collection of libraries.</returns>
    ''' 
    ''' <remarks></remarks>
    Function GetWbsLibraries(ByVal LibrariesProvider As ILibrariesProvider, ByVal ToDepth As Integer, ByVal SearchAncestors As Boolean) As LibraryCollection

	''' <summary>
	''' Retrieves the expansion sets contained in the provided LibrariesProvider.
	''' </summary>
	''' 
	''' <param name="LibrariesProvider">The package containing the libraries of interest.</param>
	''' <param name="ToDepth">The number of levels down that the search for libraries should proceed, starting with one representing
	''' libraries found in the srop subfolders or corresponding location within the LibrariesProvider.</param>
	''' <parm name="SearchAncestors">Specifies whether libraries found in folders or corresponding locations that are ancestors
	''' to the folder or location represening the LibrariesProvider are also to be retrieved.</parm>
	''' 
	''' <returns>A collection of expansion sets.</returns>
	''' 
	''' <remarks></remarks>
	Function GetExpansionSets(ByVal LibrariesProvider As ILibrariesProvider, ByVal ToDepth As Integer, ByVal SearchAncestors As Boolean) As ExpansionSetCollection

	''' <summary>
	''' Retrieves the phases contained in the provided LibrariesProvider.
	''' </summary>
	''' 
	''' <param name="LibrariesProvider">The package containing the libraries of interest.</param>
	''' <param name="ToDepth">The number of levels down that the search for libraries should proceed, starting with one representing
	''' libraries found in the srop subfolders or corresponding location within the LibrariesProvider.</param>
	''' <parm name="SearchAncestors">Specifies whether libraries found in folders or corresponding locations that are ancestors
	''' to the folder or location represening the LibrariesProvider are also to be retrieved.</parm>
	''' 
	''' <returns>A phase collection.</returns>
	''' 
	''' <remarks></remarks>
	Function GetPhases(ByVal LibrariesProvider As ILibrariesProvider, ByVal ToDepth As Integer, ByVal SearchAncestors As Boolean) As PhaseCollection

	''' <summary>
	''' Retrieves the subjects contained in the provided LibrariesProvider.
	''' </summary>
	''' 
	''' <param name="LibrariesProvider">The package containing the libraries of interest.</param>
	''' <param name="ToDepth">The number of levels down that the search for libraries should proceed, starting with one representing
	''' libraries found in the srop subfolders or corresponding location within the LibrariesProvider.</param>
	''' <parm name="SearchAncestors">Specifies whether libraries found in folders or corresponding locations that are ancestors
	''' to the folder or location represening the LibrariesProvider are also to be retrieved.</parm>
	''' 
	''' <returns>A subject collection.</returns>
	''' 
	''' <remarks></remarks>
	Function GetSubjects(ByVal LibrariesProvider As ILibrariesProvider, ByVal ToDepth As Integer, ByVal SearchAncestors As Boolean) As SubjectCollection

	''' <summary>
	''' Retrieves the variables contained in the provided LibrariesProvider.
	''' </summary>
	''' 
	''' <param name="LibrariesProvider">The package containing the libraries of interest.</param>
	''' <param name="ToDepth">The number of levels down that the search for libraries should proceed, starting with one representing
	''' libraries found in the srop subfolders or corresponding location within the LibrariesProvider.</param>
	''' <parm name="SearchAncestors">Specifies whether libraries found in folders or corresponding locations that are ancestors
	''' to the folder or location represening the LibrariesProvider are also to be retrieved.</parm>
	''' 
	''' <returns>A variable collection.</returns>
	''' 
	''' <remarks></remarks>
	Function GetVariables(ByVal LibrariesProvider As ILibrariesProvider, ByVal ToDepth As Integer, ByVal SearchAncestors As Boolean) As VariableCollection

End Interface
End Namespace
