' Declares a COM-visible broadcast listener that a packager gives an id through Register when the
' listener is registered.
Imports WeldeMex.Aceit.Util.Broadcasting


<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
<System.Runtime.InteropServices.Guid("65B27D6F-8FF6-4226-9481-CF34AB5961DA")> _
Public Interface IHeartbeat
	Inherits IBroadcastListener

	Sub Register(Id As Integer)

End Interface
