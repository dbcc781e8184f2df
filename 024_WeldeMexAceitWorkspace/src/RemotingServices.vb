' Implements the COM services by delegation. Packagers come from
' Packager.GetRemoteInstance(launch), which applies the local path, no local copy and non-silent
' mode. Heartbeats are built fresh with the given name.
Imports WeldeMex.Aceit.Util


<System.Runtime.InteropServices.Guid("068092DD-6D7E-4D46-A5AA-990BFBFFF6F6")> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class RemotingServices
	Implements IRemotingServices

#Region "Methods"
	Public Function GetRemotePackager(launch As Boolean) As Packager Implements IRemotingServices.GetRemotePackager
		Return Packager.GetRemoteInstance(launch)
	End Function

	Public Function CreateHeartbeat(name As String) As Heartbeat Implements IRemotingServices.CreateHeartbeat
		Return New Heartbeat(name)
	End Function

#End Region

End Class
