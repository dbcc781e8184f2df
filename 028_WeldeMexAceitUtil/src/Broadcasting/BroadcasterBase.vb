#If Not _MyType = "Empty" Then

Imports WeldeMex.Aceit.Util.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.InteropServices
Imports System.Net.Sockets

Namespace Broadcasting

	''' <summary>
	'''   Base class for broadcasting information between instances.
	''' </summary>
	Public MustInherit Class BroadcasterBase
		Inherits RemotableObjectBase

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		'''   Contructor
		''' </summary>
		''' <param name="remote">
		'''   If broadcasting class is meant to be exposed to the network. 
		''' </param>
		''' <param name="protocol">
		'''   Protocol of remote.
		''' </param>
		''' <param name="port">
		'''   Port of remote (only valid with TCP).
		''' </param>
		''' <param name="name">
		'''   Name associated with remoted class.
		''' </param>
		''' <param name="isSilent">
		'''   If class should throw exceptions.
		''' </param>
		Public Sub New(ByVal remote As Boolean, _
		   ByVal protocol As ProtocolEnum, ByVal port As Integer, _
		   ByVal name As String, ByVal isSilent As Boolean)

			MyBase.New(remote, protocol, port, name, isSilent)

		End Sub

		''' <summary>
		'''   Returns the name of the instance of the class.
		''' </summary>
		''' <remarks>
		'''   By default, this returns the concrete type name of the object.
		'''   However, if the derived object does not overload this 
		'''   function, instance specific (though not serializable),
		'''   information, such as the instance name, could be provided as
		'''   well.
		''' </remarks>
		Protected Overridable ReadOnly Property InstanceName() As String
			Get
				' TypeName reports the runtime type, so derived classes get their own name without
				' overriding.
				Return TypeName(Me)
			End Get
		End Property

		''' <summary>
		'''   Enumeration of delegates.
		''' </summary>
		''' <remarks>
		'''   This collection contains groups of delegates and their
		'''   listeners. Each group is kept separate and can be
		'''   addressed by its identifier (its index into the collection).
		'''   Further, a group can be selected by an object identifier
		'''   that is maps to the position of the object in the
		'''   collection. Thus for example, the objects could be
		'''   collections and their indexes, the indexes of their
		'''   corresponding objects within the hierarchy.
		''' </remarks>
		Private mListeners As Hashtable() = New Hashtable() {New Hashtable()}

		''' <summary>
		'''   Broadcast groups.
		''' </summary>
		Private mBroadcastGroups As Object() = New Object(0 To 0) {}

		''' <summary>
		'''   Count of broadcast groups.
		''' </summary>
		Private mBroadcastGroupCount As Integer = 1

		''' <summary>
		'''   Adds a broadcast group to the collection of broadcast
		'''   delegates and the option for binding each group to
		'''   an object in the given set of objects.
		''' </summary>
		''' <param name="key">
		'''   Object to bind group to.
		''' </param>
		''' <returns>
		'''   The index of the new broadcast group. If the object already exists,
		'''   a negative index of the original position plus one is returned.
		''' </returns>
		Protected Function AddBroadcastGroup(ByVal key As Object) As Integer
			' Find broadcast group place holder.
			Dim index As Integer = System.Array.IndexOf( _
				mBroadcastGroups, key)

			' mBroadcastGroups, mListeners and mBroadcastGroupCount stay the same length. Slot 0
			' is the default group, keyed by Nothing. An existing key returns Not index, so a
			' group found at 2 gives -3 and Nothing gives -1.
			If (index < 0) Then
				' Broadcast group was not found. Now add it.

				' Increment the group count.
				mBroadcastGroupCount += 1

				' Get new index.
				index = (mBroadcastGroupCount - 1)

				' Resize the group name and listener containers.
				ReDim Preserve mBroadcastGroups(0 To index)
				' Both arrays grow together, keeping the group key and its listener table at the
				' same index.
				mBroadcastGroups(index) = key
				ReDim Preserve mListeners(0 To index)
				mListeners(index) = New Hashtable()

				Return index
			Else
				' Broadcast group was found. Return negative (+1) index of
				' existing group.
				Return Not index
			End If

		End Function

		Protected Function GetBroadcastGroupId(ByVal key As Object) As Integer
			' Nothing maps to the default group 0. An unknown key gives -1, which the range checks
			' below treat as no group.
			If (Not key Is Nothing) Then
				Return System.Array.IndexOf(mBroadcastGroups, key)
			Else
				Return 0
			End If
		End Function

		''' <summary>
		'''   Broadcasts the given message asynchronously to all of the
		'''   listeners of the default group.
		''' </summary>
		''' <param name="sender">The sender of the message.</param>
		''' <param name="e">The arguments of the message.</param>
		''' <returns>
		'''   True if the message was entered onto the broadcast
		'''   queues for all of the listeners in the collection.
		''' </returns>
		Protected Function BeginBroadcast(ByVal sender As Object, _
			ByVal e As BroadcastArgs) As Boolean
			Return BeginBroadcast(sender, e, 0)
		End Function ' BeginBroadcast

		''' <summary>
		'''   Broadcasts the given message asynchronously to all of the
		'''   listeners of the given group.
		''' </summary>
		''' <param name="sender">The sender of the message.</param>
		''' <param name="e">The arguments of the message.</param>
		''' <param name="groupId">Identifier of the broadcast group.</param>
		''' <returns>
		'''   True if the message was entered onto the broadcast
		'''   queues for all of the listeners in the collection.
		''' </returns>
		Protected Function BeginBroadcast(ByVal sender As Object, _
			ByVal e As BroadcastArgs, ByVal groupId As Integer) As Boolean
			' Assume failure
			Dim result As Boolean
			' An out-of-range group returns False and invokes nobody.
			If (0 <= groupId AndAlso _
				groupId < mBroadcastGroupCount) Then
				' The keys are copied because RemoveDelegate may change the Hashtable during the
				' loop, and enumerating a changed Hashtable throws.
				Dim delegates As ArrayList
				SyncLock mListeners(groupId).SyncRoot
					delegates = New ArrayList(mListeners(groupId).Keys)
				End SyncLock
				For Each delegateObj As BroadcastDelegate In _
					delegates
					' result becomes True once any one listener's call has started; later failures
					' do not reset it. groupId travels as AsyncState so EndBroadcast can prune the
					' right group. A SocketException drops the listener; other errors leave it
					' registered.
					Try
						' Initialize call to progress event.
						Dim i As IAsyncResult = _
							delegateObj.BeginInvoke( _
								sender, e, AddressOf EndBroadcast, groupId)

						' Set for success.
						result = True

					Catch ex As SocketException
						' Broadcast target is no longer.
						RemoveDelegate(delegateObj, groupId)
					Catch ex As Exception
					End Try
				Next

				' Returns to caller.
				Return result
			Else
				Return False
			End If
		End Function ' BeginBroadcast

		''' <summary>
		'''   Add a listener to the collection.
		''' </summary>
		''' <param name="listener">Listener to add.</param>
		Protected Sub AddListener(ByVal listener As IBroadcastListener)
			AddListener(listener, 0)

		End Sub ' AddListener

		''' <summary>
		'''   Add a listener to the collection.
		''' </summary>
		''' <param name="listener">Listener to add.</param>
		''' <param name="groupId">Identifier of the broadcast group.</param>
		Protected Sub AddListener(ByVal listener As IBroadcastListener, _
			ByVal groupId As Integer)

			' An unknown group throws here, whereas broadcasting to one only returns False.
			If (groupId < 0 OrElse _
				mBroadcastGroupCount <= groupId) Then
				Throw New ArgumentOutOfRangeException("groupId")
			End If

			' Add the listener the broadcast group.
			Dim broadcastHandler As New BroadcastDelegate( _
				AddressOf listener.OnBroadcastReceived)
			' Delegates to the same method of the same object are equal keys, so adding a listener
			' twice to one group makes Hashtable.Add throw.
			SyncLock mListeners(groupId).SyncRoot
				mListeners(groupId).Add(broadcastHandler, listener)
			End SyncLock

		End Sub ' AddListener

		''' <summary>
		'''   Removes a listener from the collection.
		''' </summary>
		''' <param name="listener">
		'''   Listener to remove.
		''' </param>
		Protected Sub RemoveListener( _
			ByVal listener As IBroadcastListener)

			RemoveListener(listener, 0)

		End Sub ' RemoveListener

		''' <summary>
		'''   Removes a listener from the collection.
		''' </summary>
		''' <param name="listener">
		'''   Listener to remove.
		''' </param>
		Protected Sub RemoveListener( _
			ByVal listener As IBroadcastListener, _
			ByVal groupId As Integer)

			' Get the delegate for the given listener.
			Dim delegateObj As BroadcastDelegate = _
				GetDelegate(listener, groupId)
			' The delegate is Nothing when the listener is absent or the group is out of range,
			' and then nothing happens.
			If (Not delegateObj Is Nothing) Then
				RemoveDelegate( _
					delegateObj, groupId)
			End If

		End Sub ' RemoveListener

		Protected Function HasListener( _
			ByVal listener As IBroadcastListener) As Boolean
			Return HasListener(listener, 0)
		End Function

		Protected Function HasListener( _
			ByVal listener As IBroadcastListener, _
			ByVal groupId As Integer) As Boolean
			' Listeners are matched by reference, not by Equals.
			Return Not (GetDelegate(listener, groupId) Is Nothing)
		End Function ' HasListener

		Protected Function HasListeners() As Boolean
			Return HasListeners(0)
		End Function
		Protected Function HasListeners(ByVal groupId As Integer) As Boolean
			' Invalid group ids give False rather than throwing.
			Return 0 <= groupId AndAlso _
				groupId < mBroadcastGroupCount AndAlso _
				0 < mListeners(groupId).Count
		End Function

		''' <summary>
		'''   Method to call when end of broadcasting finishes.
		''' </summary>
		''' <param name="ar">
		'''   Async argument result.
		''' </param>
		Private Sub EndBroadcast(ByVal ar As IAsyncResult)
			Try
				Dim asyncResult As AsyncResult = _
					DirectCast(ar, AsyncResult)

				' The AsyncResult carries the delegate that BeginBroadcast started and the group
				' id passed as state.
				If (TypeOf asyncResult.AsyncDelegate Is BroadcastDelegate) Then
					Dim groupId As Integer = CInt(asyncResult.AsyncState)
					Dim broadcast As BroadcastDelegate = _
						DirectCast(asyncResult.AsyncDelegate, _
							BroadcastDelegate)

					' EndInvoke rethrows failures from the listener call. A SocketException
					' unregisters the listener, and any other failure is ignored.
					Try
						' Broadcast target might be no longer. So try the
						' invocation.
						broadcast.EndInvoke(ar)

					Catch ex As SocketException
						' Broadcast target is no longer.
						RemoveDelegate( _
							broadcast, groupId)
					Catch ex As Exception
					End Try
				End If
			Finally
				' Necessary to ensure dlls can be unloaded.
				ar.AsyncWaitHandle.Close()
			End Try
		End Sub ' EndBroadcast

		''' <summary>
		'''   Returns the delegates the given listener.
		''' </summary>
		''' <param name="listener">
		'''   Listener to find.
		''' </param>
		''' <returns>
		'''   The <see cref="BroadcastDelegate" /> handler that invokes
		'''   the <see cref="IBroadcastListener.OnBroadcastReceived" />
		'''   method or <see cref="Nothing" />.
		''' </returns>
		Private Function GetDelegate(ByVal listener As IBroadcastListener, _
			ByVal groupId As Integer) As BroadcastDelegate

			' Make sure that groupId is within range.
			If (0 <= groupId AndAlso _
				groupId < mBroadcastGroupCount) Then
				' Get the Async group.
				SyncLock mListeners(groupId).SyncRoot
					For Each del As BroadcastDelegate In _
							mListeners(groupId).Keys
						' Check for same object.
						If (DirectCast(mListeners(groupId)(del), _
							IBroadcastListener) Is listener) Then
							' Found it.
							Return del
						End If
					Next
				End SyncLock
			Else
				' A valid group with no matching listener also yields Nothing, by falling out of
				' the loop.
				Return Nothing
			End If
		End Function ' GetDelegate

		''' <summary>
		'''   Removes the given delegate from the listeners of the given
		'''   broadcast group.
		''' </summary>
		''' <param name="delegate">
		'''   Delegate to remove.
		''' </param>
		Private Sub RemoveDelegate( _
			ByVal [delegate] As BroadcastDelegate, _
			ByVal groupId As Integer)
			' Check that the group is within range.
			If (0 <= groupId AndAlso _
				groupId < mBroadcastGroupCount) Then
				' Hashtable.Remove ignores a missing key, so a listener removed by both
				' BeginBroadcast and EndBroadcast does not throw.
				SyncLock mListeners(groupId).SyncRoot
					mListeners(groupId).Remove( _
						[delegate])
				End SyncLock
			End If
		End Sub ' RemoveDelegate

	End Class ' Broadcaster

End Namespace

#End If
