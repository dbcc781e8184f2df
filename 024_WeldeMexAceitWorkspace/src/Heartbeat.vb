Imports WeldeMex.Aceit.Util.Broadcasting

''' <summary>
''' A client's heartbeat with the packager: registered through Packager.RegisterHeartbeat, it hears
''' the packager's beat every second, so the client can tell that the packager is alive.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class Heartbeat
    Inherits MarshalByRefObject
    Implements IHeartbeat

    Private ReadOnly mName As String
    Private mId As Integer = -1
    Private mLastBeat As Date = Date.MinValue

    Public Sub New(ByVal name As String)
        mName = name
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>The id the packager gave; -1 before registration.</summary>
    Public ReadOnly Property Id() As Integer
        Get
            Return mId
        End Get
    End Property

    Public ReadOnly Property IsRegistered() As Boolean
        Get
            Return mId >= 0
        End Get
    End Property

    ''' <summary>When the last beat was heard; Date.MinValue before the first.</summary>
    Public ReadOnly Property LastBeat() As Date
        Get
            Return mLastBeat
        End Get
    End Property

    Public Sub Register(ByVal id As Integer) Implements IHeartbeat.Register
        mId = id
    End Sub

    Public Sub OnBroadcastReceived(ByVal sender As Object, ByVal e As BroadcastArgs) Implements IBroadcastListener.OnBroadcastReceived
        If e IsNot Nothing AndAlso e.Type = BroadcastTypeFlags.Heartbeat Then mLastBeat = Date.Now
    End Sub

End Class
