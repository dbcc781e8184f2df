#If Not _MyType = "Empty" Then

Imports System.Runtime.InteropServices

Namespace Broadcasting

	''' <summary>
	'''   Base class for broadcast messages.
	''' </summary>
	<Serializable()> _
	<ComVisible(True)> _
	<Guid("DF475B6B-9D1C-4082-978A-662260E0EB3B")> _
	Public Class BroadcastArgs
		Inherits EventArgs
		Implements IBroadcastArgs

		''' <summary>
		'''   The flags for a given instance of <see cref="BroadcastArgs" />.
		''' </summary>
		Private mType As BroadcastTypeFlags

		''' <summary>
		'''   Time at which the broadcast occurred.
		''' </summary>
		Private mTimestamp As DateTime

		''' <summary>
		'''   Initializes a new instance of <see cref="BroadcastArgs" />
		'''   with no bradcast type.
		''' </summary>
		Public Sub New()
			' 0 means no broadcast type flag is set.
			Me.New(0)
		End Sub ' New

		''' <summary>
		'''   Initializes a new instance of <see cref="BroadcastArgs" />
		'''   with the given broadcast type.
		''' </summary>
		''' <param name="type">
		'''   Type of the boradcast.
		''' </param>
		Public Sub New(ByVal type As BroadcastTypeFlags)
			' Set timestamp for broadcast message.
			mTimestamp = Now

			' Set type (publically visible).
			mType = type
		End Sub ' New

		''' <summary>
		''' Type and Timestamp are set only in the constructor. Because the class is Serializable, a
		''' remote listener receives copies of these values.
		''' </summary>
		Public ReadOnly Property Type() As BroadcastTypeFlags _
			Implements IBroadcastArgs.Type
			Get
				Return mType
			End Get
		End Property

		''' <summary>
		''' This is the creating process's local clock at construction, not the time of delivery.
		''' </summary>
		Public ReadOnly Property Timestamp() As DateTime _
			Implements IBroadcastArgs.Timestamp
			Get
				Return mTimestamp
			End Get
		End Property

	End Class

End Namespace

#End If
