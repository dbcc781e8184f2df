' COM-visible entry point that hands requests to the methodology types. GetLibraries forwards its
' arguments unchanged to MethodologyLibrary.GetLibraries, and GetCers builds a CerCollection
' straight from the provider with the given depth, ancestor search and visibility.
Imports System
Imports System.Runtime.InteropServices


Namespace Methodology
<Guid("8906710D-7E11-4411-A0B4-603D91A4DD9F")> _
<ComVisible(True)> _
Public Class MethodologyLibrarian
	Implements IMethodologyLibrarian

	Public Function GetLibraries(ByVal librariesProvider As ILibrariesProvider, _
									ByVal toDepth As Integer, _
									ByVal searchAncestors As Boolean) _
										As LibraryCollection Implements IMethodologyLibrarian.GetLibraries
		Return MethodologyLibrary.GetLibraries(librariesProvider, toDepth, searchAncestors)
	End Function

	''' <summary>
	''' Not bound to IMethodologyLibrarian, so it is reachable only on the class itself.
	''' </summary>
	Public Function GetCers(ByVal librariesProvider As ILibrariesProvider, _
									ByVal toDepth As Integer, _
									ByVal searchAncestors As Boolean, _
									ByVal cerVisibility As Aceit.Util.Collections.HierarchicalVisibilityEnum) _
										As CerCollection
		Return New CerCollection(librariesProvider, toDepth, searchAncestors, cerVisibility)
	End Function

End Class
End Namespace
