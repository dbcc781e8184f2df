Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Channels.Http
Imports System.Runtime.Serialization.Formatters

Namespace Remoting

    Public Class RemotableObjectBase
        Inherits MarshalByRefObject

#Region " -- Class Members ---------------------------------------------------------------------"

        Private mIsSilent As Boolean
        ''' <summary>
        ''' Shared across all callers. It records the protocols whose client channel is already
        ''' registered in this process. The SyncLock lets only one caller at a time check and
        ''' register, so each protocol is registered at most once.
        ''' </summary>
        Private Shared mClientProtocols As New Hashtable

        Public Shared Function GetRemoteInstance(ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal name As String) As RemotableObjectBase
            Return RemotableObjectBase.GetRemoteInstance(protocol, port, name, False, Nothing, False)
        End Function 'GetRemoteInstance

        Public Shared Function GetRemoteInstance(ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal name As String, ByVal launch As Boolean) As RemotableObjectBase
            Return RemotableObjectBase.GetRemoteInstance(protocol, port, name, launch, Nothing, False)
        End Function 'GetRemoteInstance

        Public Shared Function GetRemoteInstance(ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal name As String, ByVal launch As Boolean, ByVal executable As String) As RemotableObjectBase
            Return RemotableObjectBase.GetRemoteInstance(protocol, port, name, launch, executable, False)
        End Function 'GetRemoteInstance

        ''' <summary>
        ''' Uses the local path as the remote path, so when launch is True the executable is started
        ''' from the local directory.
        ''' </summary>
        Public Shared Function GetRemoteInstance(ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal name As String, ByVal launch As Boolean, ByVal executable As String, ByVal isSilent As Boolean) As RemotableObjectBase
            Return RemotableObjectBase.GetRemoteInstance(protocol, port, name, launch, executable, Files.GetLocalPath, False, isSilent)
        End Function 'GetRemoteInstance

        Public Shared Function GetRemoteInstance(ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal name As String, ByVal launch As Boolean, ByVal executable As String, ByVal remotePath As String) As RemotableObjectBase
            Return RemotableObjectBase.GetRemoteInstance(protocol, port, name, launch, executable, remotePath, False, False)
        End Function 'GetRemoteInstance

        Public Shared Function GetRemoteInstance(ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal name As String, ByVal launch As Boolean, ByVal executable As String, ByVal remotePath As String, ByVal copyLocal As Boolean) As RemotableObjectBase
            Return RemotableObjectBase.GetRemoteInstance(protocol, port, name, launch, executable, remotePath, copyLocal, False)
        End Function 'GetRemoteInstance

        ''' <summary>
        ''' Registers a client channel for the protocol on first use. When launch is True, it starts
        ''' the executable, first copying it into the local directory when copyLocal is set and the
        ''' local copy is missing or older. It then connects to the named object on localhost and
        ''' probes it. The result is Nothing when the probe fails.
        ''' </summary>
        Public Shared Function GetRemoteInstance(ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal name As String, ByVal launch As Boolean, ByVal executable As String, ByVal remotePath As String, ByVal copyLocal As Boolean, ByVal isSilent As Boolean) As RemotableObjectBase
            SyncLock mClientProtocols
                If Not mClientProtocols.ContainsKey(protocol) Then
                    RemotableObjectBase.InitializeChannel(String.Empty, protocol, 0, isSilent)
                    mClientProtocols(protocol) = True
                End If
            End SyncLock
            If launch Then
                Dim remoteFile As String = Files.JoinNameAndPath(remotePath, executable)
                Dim shellFile As String = Nothing
                If Not copyLocal Then
                    shellFile = remoteFile
                Else
                    If IO.File.Exists(remoteFile) Then
                        Dim localFile As String = Files.JoinNameAndPath(Files.GetLocalPath, executable)
                        If (Not IO.File.Exists(localFile)) OrElse IO.File.GetLastWriteTime(localFile) < IO.File.GetLastWriteTime(remoteFile) Then
                            Try
                                IO.File.Copy(remoteFile, localFile, True)
                            Catch ex As Exception

                            End Try
                        End If
                        shellFile = localFile
                    End If
                End If
                Try
                    ' Shell starts the process without waiting for it. The connection below only
                    ' succeeds once the process is publishing the object.
                    Shell(shellFile, AppWinStyle.MinimizedFocus, False)
                Catch ex As Exception

                End Try
            End If
            Dim type As Type = GetType(RemotableObjectBase)
            Dim remotable As RemotableObjectBase = CType(Activator.GetObject(type, protocol.ToString & "://localhost:" & port & "/" & name), RemotableObjectBase)
            Try
                ' Test forces a real round trip to the server. Any failure, such as no server
                ' listening, returns Nothing instead of throwing.
                remotable.Test()
                Return remotable
            Catch ex As Exception
                Return Nothing
            End Try
        End Function 'GetRemoteInstance

        ''' <summary>
        ''' Builds a TCP or HTTP channel bound to the loopback address, so it accepts only
        ''' connections from the same machine. Any other protocol value registers nothing.
        ''' </summary>
        Private Shared Sub InitializeChannel(ByVal id As String, ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal isSilent As Boolean)
            If id Is Nothing Then
                id = String.Empty
            End If
            Dim channel As IChannel = Nothing
            Dim properties As New Hashtable
            properties("name") = id
            properties("port") = port
            properties("bindTo") = Net.IPAddress.Loopback.ToString()
            Dim clientProvider As New BinaryClientFormatterSinkProvider
            Dim serverProvider As New BinaryServerFormatterSinkProvider
            ' With TypeFilterLevel.Full, the server-side formatter deserializes every type in
            ' incoming calls, including object references passed as arguments.
            serverProvider.TypeFilterLevel = TypeFilterLevel.Full
            If protocol = ProtocolEnum.Tcp Then
                channel = New TcpChannel(properties, clientProvider, serverProvider)
            ElseIf protocol = ProtocolEnum.Http Then
                channel = New HttpChannel(properties, clientProvider, serverProvider)
            End If
            If channel IsNot Nothing Then
                ChannelServices.RegisterChannel(channel, False)
                If Not isSilent Then
                    If port <> 0 Then
                        Console.WriteLine("Using '{0}' channel on port #{1}", protocol.ToString, port)
                    Else
                        Console.WriteLine("Using '{0}' channel", protocol.ToString)
                    End If
                End If
            End If
        End Sub 'InitializeChannel

#End Region

#Region " -- Constructors & Startup --------------------------------------------------------------"

        Public Sub New()
            MyBase.New()
        End Sub 'New

        ''' <summary>
        ''' When remote is True, registers a channel on the given port using name as the channel
        ''' name. It then publishes this instance under name as its URI, which is what
        ''' GetRemoteInstance looks up with the same name and port.
        ''' </summary>
        Public Sub New(ByVal remote As Boolean, ByVal protocol As ProtocolEnum, ByVal port As Integer, ByVal name As String, ByVal isSilent As Boolean)
            MyBase.New()
            If remote Then
                InitializeChannel(name, protocol, port, isSilent)
                RemotingServices.Marshal(Me, name)
            End If
            Me.mIsSilent = isSilent
        End Sub 'New

#End Region

#Region " -- Members -----------------------------------------------------------------------------"

        Protected ReadOnly Property IsSilent() As Boolean
            Get
                Return Me.mIsSilent
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing gives the published object an unlimited lease, so remoting keeps it
        ''' alive until the process ends.
        ''' </summary>
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' Liveness probe that GetRemoteInstance calls through the proxy.
        ''' </summary>
        Public Function Test() As Boolean
            Return True
        End Function

#End Region

    End Class

End Namespace 'WeldeMex.Aceit.Util.Remoting
