Imports System.Runtime.InteropServices

Namespace Methodology

''' <summary>
''' Base interface for a CER
''' </summary>
''' 
''' <remarks></remarks>
<InterfaceType(ComInterfaceType.InterfaceIsDual), _
 Guid("99F0D183-F6AC-4BEE-81E9-AB09CBB517B8"), _
 ComVisible(True)> _
Public Interface ICerBase

	''' <summary>
	''' Gets the parent library
	''' </summary>
	''' 
	''' <returns>library</returns>
	''' 
	''' <remarks></remarks>
	ReadOnly Property Library() As Library

	''' <summary>
	''' Gets the indenture level
	''' </summary>
	''' 
	''' <returns></returns>
	''' 
	''' <remarks></remarks>
	ReadOnly Property IndentureLevel() As Integer

	''' <summary>
	''' These two text properties are shared by every CER. In CerBase, setting either one goes
	''' through the properties tracker that IsModified consults.
	''' </summary>
	Property Description() As String

	Property DefinitionKeyword() As String

End Interface
End Namespace
