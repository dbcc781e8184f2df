Option Strict On
Option Explicit On

Imports System.Xml.XPath
Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Events

Namespace Methodology
''' <summary>
''' COM-visible dual interface for a collection of CERs. Only the count is exposed to COM through
''' it.
''' </summary>
<ComVisible(True), _
 Guid("7F171F18-BDFB-4B48-89AA-9CD68E27836B"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface ICerCollection

    #Region "Collection Properties"

		''' <summary>
		''' Gets the number of cers in the collection
		''' </summary>
		''' 
		''' <value></value>
		''' <returns>cer count</returns>
		''' 
		''' <remarks></remarks>
    ReadOnly Property Count() As Integer

    #End Region

End Interface
End Namespace
