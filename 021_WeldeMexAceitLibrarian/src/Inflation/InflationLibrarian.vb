' Entry point that hands out inflation sets and inflation tables for a libraries provider; each
' call builds a new collection and passes the provider, the depth limit and the ancestor-search
' flag straight through.
Imports System.Runtime.InteropServices

Namespace Inflation
<Guid("D7B673BE-53A3-4A55-9F8A-F4E198CA92F3")> _
<ComVisible(True)> _
Public Class InflationLibrarian
	Implements IInflationLibrarian

	Public Function GetInflationSets(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As InflationSetCollection Implements IInflationLibrarian.GetInflationSets
		Return New InflationSetCollection(librariesProvider, toDepth, searchAncestors)
	End Function

	Public Function GetInflationTables(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As InflationTableCollection Implements IInflationLibrarian.GetInflationTables
		Return New InflationTableCollection(librariesProvider, toDepth, searchAncestors)
	End Function
End Class
End Namespace
