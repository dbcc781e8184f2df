Imports System.Runtime.InteropServices

Namespace Methodology
''' <summary>
''' COM-visible dual interface for a CER. It exposes the equation and the custom fields, which are
''' keyed by FieldIdEnum.
''' </summary>
<ComVisible(True), _
 Guid("BFA97D7A-8C55-4CAD-ADE5-A92167BC3FC4"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface ICer

	''' <summary>
	''' Get the equation
	''' </summary>
	''' 
	''' <returns>equation</returns>
	''' 
	''' <remarks></remarks>
	ReadOnly Property Equation() As Equation

	''' <summary>
	''' Gets or sets the value specified x-attribute
	''' </summary>
	''' 
	''' <param name="FieldId">field value</param>
	''' 
	''' <remarks></remarks>
	Property Field(ByVal FieldId As FieldIdEnum) As String

End Interface
End Namespace
