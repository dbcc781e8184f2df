' Wraps a delegate as a broadcast listener on one source. The constructor subscribes it for the
' given type, and received broadcasts go to the delegate. Dispose unsubscribes with the same type
' and drops both references, so a second Dispose does nothing.
Imports WeldeMex.Aceit.Util.Broadcasting


Public Class SourceListener
	Inherits MarshalByRefObject
	Implements IDisposable
	Implements IBroadcastListener

	Public Sub New(source As SourceBase, type As BroadcastTypeFlags, broadcastDelegate As BroadcastDelegate)
		If source Is Nothing Then Throw New ArgumentNullException("source")
		If broadcastDelegate Is Nothing Then Throw New ArgumentNullException("broadcastDelegate")
		source.AddListener(Me, type)

		mSource = source
		mType = type
		mBroadcastDelegate = broadcastDelegate
	End Sub

	''' <summary>
	''' Returning Nothing gives this remoted object an unlimited lease, so a source in another
	''' process can keep calling it.
	''' </summary>
	Public Overrides Function InitializeLifetimeService() As Object
		Return Nothing
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	Private Sub OnBroadcastReceived(sender As Object, e As BroadcastArgs) Implements IBroadcastListener.OnBroadcastReceived
		If mBroadcastDelegate IsNot Nothing Then
			mBroadcastDelegate.Invoke(sender, e)
		End If
	End Sub

	Protected Overridable Sub Dispose(disposing As Boolean)
		If disposing AndAlso mSource IsNot Nothing Then
			mSource.RemoveListener(Me, mType)
			mSource = Nothing
			mBroadcastDelegate = Nothing
		End If
	End Sub

	Private mSource As SourceBase
	Private mType As BroadcastTypeFlags
	Private mBroadcastDelegate As BroadcastDelegate

End Class
