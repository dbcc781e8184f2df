' Declares the COM-visible packager contract: the file collection it tracks, adding and removing
' heartbeat listeners, and stopping its heartbeat.
Imports WeldeMex.Aceit.Util

''' <summary>
''' Provides for tracking, synchronizing, and remoting sources.
''' </summary>
<System.Runtime.InteropServices.Guid("EC1C1686-025A-4E41-8531-C0C0E019104D")> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface IPackager

#Region "Properties"
	ReadOnly Property Files As SourceCollection

#End Region

#Region "Methods"
	Sub Close()
	''' <summary>
	''' In Packager, returns the new id, or -1 when the heartbeat is already a listener.
	''' </summary>
	Function RegisterHeartbeat(Heartbeat As Heartbeat) As Integer
	Sub UnregisterHeartbeat(Heartbeat As Heartbeat)
	Sub [Stop]()

#End Region

End Interface
