' Declares the COM entry point for getting a packager, with a flag passed on to the remote lookup,
' and for creating named heartbeats.
Imports WeldeMex.Aceit.Util


<System.Runtime.InteropServices.Guid("CF422530-5D1F-4BE9-B225-1B85AEC6F97A")> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface IRemotingServices

	Function GetRemotePackager(Launch As Boolean) As Packager
	Function CreateHeartbeat(Name As String) As Heartbeat

End Interface
