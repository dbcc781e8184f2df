Option Strict On
Option Explicit On

Imports WeldeMex.Aceit.Packager

Imports System.Runtime.InteropServices
Namespace Methodology
''' <summary>
''' Early-bound COM clients call a dual interface by vtable slot. Members must keep their order, and
''' any change to the layout needs a new Guid.
''' </summary>
<Guid("D31243B9-8ACF-4FE4-A0C6-B509D2BC11D9"), _
 ComVisible(True), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IMethodologyLibrarian

	''' <summary>
	''' Retrieves the methodology libraries contained in the provided LibrariesProvider.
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
	Function GetLibraries(ByVal LibrariesProvider As ILibrariesProvider, ByVal ToDepth As Integer, ByVal SearchAncestors As Boolean) As LibraryCollection

End Interface
End Namespace
