Imports System.IO
Imports System.Threading

Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Broadcasting
Imports WeldeMex.Aceit.Util.Remoting


<System.Runtime.InteropServices.Guid("FD6417B0-1467-458D-B20C-F76B3E4C3DD6")> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class Packager
	Inherits BroadcasterBase
	Implements IPackager

#Region "Constructor"
	Public Shared Shadows Function GetRemoteInstance(launch As Boolean) As Packager
		Return GetRemoteInstance(launch, False)
	End Function

	Public Shared Shadows Function GetRemoteInstance(launch As Boolean, isSilent As Boolean) As Packager
		' Defaults to the local path, no local copy and, unless given, non-silent output.
		Return GetRemoteInstance(launch, Util.Files.GetLocalPath(), False, isSilent)
	End Function

	Public Shared Shadows Function GetRemoteInstance(launch As Boolean, remotePath As String) As Packager
		Return GetRemoteInstance(launch, remotePath, False, False)
	End Function

	Public Shared Shadows Function GetRemoteInstance(launch As Boolean, remotePath As String, copyLocal As Boolean) As Packager
		Return GetRemoteInstance(launch, remotePath, copyLocal, False)
	End Function

	Public Shared Shadows Function GetRemoteInstance(launch As Boolean, remotePath As String, copyLocal As Boolean, isSilent As Boolean) As Packager
		Return CType(RemotableObjectBase.GetRemoteInstance(PROTOCOL, CHANNEL_PORT, CLASS_NAME, launch, EXECUTABLE_NAME, remotePath, copyLocal, isSilent), Packager)
	End Function

	Shared Sub New()
		InitializeXceed()
	End Sub

	''' <summary>
	''' Default constructor.
	''' </summary>
	''' <remarks>Useful when the server is not remote.</remarks>
	Public Sub New()
		Me.New(Nothing, False, False)
	End Sub

	''' <summary>
	''' Default constructor.
	''' </summary>
	''' <param name="heartbeatLed">Passes heartbeatLed.</param>
	Public Sub New(heartbeatLed As Forms.Led)
		Me.New(heartbeatLed, False, False)
	End Sub

	''' <summary>
	''' Default constructor.
	''' </summary>
	''' <param name="remote">True to indicate that the server is running in a
	'''   remote process.</param>
	Public Sub New(remote As Boolean)
		Me.New(Nothing, remote, False)
	End Sub

	Public Sub New(remote As Boolean, isSilent As Boolean)
		Me.New(Nothing, remote, isSilent)
	End Sub

	''' <summary>
	''' Default constructor.
	''' </summary>
	''' <param name="heartbeatLed">Passes heartbeatLed.</param>
	'''<param name="remote">True to indicate that the server is running in a
	'''   remote process.</param>
	Public Sub New(heartbeatLed As Forms.Led, remote As Boolean)
		Me.New(heartbeatLed, remote, False)
	End Sub

	''' <summary>
	''' Constructor
	''' </summary>
	''' <param name="remote">True to indicate that the server is running in a
	'''   remote process.</param>
	'''<param name="heartbeatLed">Passes heartbeatLed.</param>
	Public Sub New(heartbeatLed As Forms.Led, remote As Boolean, isSilent As Boolean)
		MyBase.New(remote, PROTOCOL, CHANNEL_PORT, CLASS_NAME, isSilent)

		mHeartbeatLed = heartbeatLed
		' The thread is created here but started only when the first heartbeat registers.
		mHeartThread = New Thread(New ThreadStart(AddressOf HeartLoop))
		mHeartThread.Name = "Heartbeat"
	End Sub

#End Region

#Region "Properties"
	Public ReadOnly Property Files As SourceCollection Implements IPackager.Files
		Get
			Return mFiles
		End Get
	End Property

#End Region

#Region "Methods"
	Public Sub Close() Implements IPackager.Close
		GC.Collect()
	End Sub

	Public Function RegisterHeartbeat(heartbeat As Heartbeat) As Integer Implements IPackager.RegisterHeartbeat
		If heartbeat Is Nothing Then
			Throw New ArgumentNullException("heartbeat")

		ElseIf heartbeat.IsRegistered Then
			Throw New ArgumentException("heartbeat has already been registered")

		ElseIf Not MyBase.HasListener(heartbeat) Then
			mHeartMutex.WaitOne()
			Try
				' Checked under the mutex so that concurrent registrations start the thread
				' only once.
				If mHeartThread.ThreadState = ThreadState.Unstarted Then
					mHeartThread.Start()
				End If
			Finally
				mHeartMutex.ReleaseMutex()
			End Try

			' Ids start at 0, because the counter begins at -1.
			Dim id As Integer = Interlocked.Increment(mLastHeartbeatId)
			heartbeat.Register(id)

			MyBase.AddListener(heartbeat)
			Return id
		End If

		Return -1
	End Function

	Public Sub UnregisterHeartbeat(heartbeat As Heartbeat) Implements IPackager.UnregisterHeartbeat
		If heartbeat IsNot Nothing Then
			If MyBase.HasListener(heartbeat) Then
				MyBase.RemoveListener(heartbeat)
			Else
				Throw New ArgumentException("heartbeat is not registered")
			End If
		End If
	End Sub

	Public Shadows Function Open(fullName As String) As FileSource
		Return Open(fullName, SourceTypeEnum.File)
	End Function

	Public Shadows Function Open(fullName As String, type As SourceTypeEnum) As FileSource
		Dim name, path As String
		' The split path and name, together with the type, identify an open source. A matching
		' one is reused rather than opened again.
		Util.Files.SplitNameAndPath(fullName, path, name)

		Dim source As FileSource = FileSource.FindFileSource(mFiles, path, name, type)
		If source Is Nothing Then
			If type = SourceTypeEnum.File Then
				source = New FileSource(path, name)
				' Nothing on disk to tell the type from: a new file, typed by its extension as it will
				' be once it is there, and made when it is committed.
				If Not Util.[Enum].IsDefined(source.Type) Then source = New FileSource(path, name, FileSource.GetFileType(Util.Files.GetExtension(name)))
			Else
				source = New FileSource(path, name, type)
			End If
			If source IsNot Nothing Then
				mFiles.Add(source)
			End If
		End If

		Return source
	End Function

	Public Overloads Sub [Stop]() Implements IPackager.[Stop]
		' Waits at most for the current beat's blink and broadcast; the loop sees the flag on its
		' next beat.
		mHeartMutex.WaitOne()
		Try
			mIsStopping = True
			' A suspended thread is resumed so that it can see the flag and leave its loop.
			If mHeartThread.ThreadState = ThreadState.Suspended Then
				mHeartThread.[Resume]()
			End If
		Finally
			mHeartMutex.ReleaseMutex()
		End Try
	End Sub

	Private Sub HeartLoop()
		If Not IsSilent Then
			Console.WriteLine("Now accepting requests")
		End If

		While True
			mHeartMutex.WaitOne()
			Try
				' The flag is read under the mutex each beat, and the loop exits on the first
				' beat after Stop sets it.
				If Not mIsStopping Then
					'blink heartbeat led
					If mHeartbeatLed IsNot Nothing Then mHeartbeatLed.Blink(100)

					'broadcast heartbeat
					MyBase.BeginBroadcast(Me, New BroadcastArgs(BroadcastTypeFlags.Heartbeat))
				Else
					Exit While
				End If

			Finally
				mHeartMutex.ReleaseMutex()
			End Try

			' The sleep happens after the mutex is released: a mutex released and taken again at
			' once need not pass to RegisterHeartbeat or Stop waiting for it.
			Thread.Sleep(1000)
		End While

		If Not IsSilent Then
			Console.WriteLine("Stopping at {0}", Now().ToLongTimeString())
		End If
	End Sub

#End Region

#Region "Members"
	Private Const PROTOCOL As ProtocolEnum = ProtocolEnum.Tcp
	Private Const CLASS_NAME As String = "Packager"
	Private Const CHANNEL_PORT As Integer = 5266
	Private Const EXECUTABLE_NAME As String = "Aceit.PackageServer.exe"
	Private Const BIN_PATH As String = "Workspace\PackageServer\Source\bin"

	Private mHeartbeatLed As Forms.Led
	Private mLastHeartbeatId As Integer = -1
	Private mHeartThread As Thread
	Private mHeartMutex As Mutex = New Mutex()
	Private mIsStopping As Boolean
	Private mFiles As SourceCollection = New SourceCollection()

#End Region

End Class
