' Records the ownership history of one tracked COM object as a list whose first entry is the
' creating method and whose last entry is the current owner. Ownership checks compare claimants by
' reference identity, and GetLocation turns each entry into a readable label for
' GetOwnershipTrace.
Imports System.Reflection

Namespace Com
	Friend Class ComReference
		Private mTimestamp As DateTime
		Private mOwnershipList As ArrayList = New ArrayList

#Region " Factory Functions "
		''' <summary>
		''' A MethodBase gives "Assembly.Type.Method", so method Foo of type Bar in assembly Baz
		''' gives "Baz.Bar.Foo"; a Type, or any other object through its own type, gives "Baz.Bar";
		''' Nothing returns Nothing.
		''' </summary>
		Public Shared Function GetLocation(ByVal owner As Object) As String
			Dim memberInfo As MethodBase
			Dim ownerType As Type
			If TypeOf owner Is MethodBase Then
				memberInfo = DirectCast(owner, MethodBase)
				ownerType = memberInfo.DeclaringType
			ElseIf TypeOf owner Is Type Then
				ownerType = DirectCast(owner, Type)
			ElseIf Not owner Is Nothing Then
				ownerType = owner.GetType
			End If
			If Not ownerType Is Nothing Then
				Dim ownerAssembly As [Assembly] = ownerType.Assembly
				Dim location As String = ownerAssembly.GetName().Name & "." & ownerType.Name
				If Not memberInfo Is Nothing Then location &= "." & memberInfo.Name
				Return location
			End If
		End Function
		Private Shared Function HasMembership(ByVal claimant As Object, ByVal owner As Object) As Boolean
			' Only identity counts, so equal but distinct objects never match; a non-match returns
			' the default False.
			If claimant Is owner Then Return True
		End Function

		Public Sub New(ByVal name As String, ByVal creator As MethodBase)
			If name Is Nothing OrElse name.Length = 0 Then Throw New ArgumentNullException("name")
			If creator Is Nothing Then Throw New ArgumentNullException("creator")
			mTimestamp = DateTime.Now
			mName = name
			' The creator is always entry 0, and the Creator property relies on that.
			mOwnershipList.Add(creator)
		End Sub
#End Region

		Private mName As String
		Public ReadOnly Property Name() As String
			Get
				Return mName
			End Get
		End Property
		Public ReadOnly Property Owner() As Object
			Get
				If mOwnershipList.Count > 0 Then Return mOwnershipList.Item(mOwnershipList.Count - 1)
			End Get
		End Property
		Public ReadOnly Property Creator() As MethodBase
			Get
				If mOwnershipList.Count > 0 Then Return DirectCast(mOwnershipList.Item(0), MethodBase)
			End Get
		End Property

		Public Sub AssignOwnership(ByVal assignee As Object)
			If assignee Is Nothing Then Throw New ArgumentNullException("assignee")
			' Only a repeat of the current owner is skipped, so an earlier owner can be appended
			' again and become current.
			If assignee IsNot Owner Then
				mOwnershipList.Add(assignee)
			End If
		End Sub
		Public Function HasCurrentOwnership(ByVal claimant As Object) As Boolean
			Return HasMembership(claimant, Owner)
		End Function
		Public Function HasPriorOwnership(ByVal claimant As Object) As Boolean
			' The scan covers the whole list, including the creator and the current owner, so a
			' current owner also counts as a prior one.
			For Each priorOwner As Object In mOwnershipList
				If HasMembership(claimant, priorOwner) Then
					Return True
				End If
			Next
		End Function

		Public Function GetOwnershipTrace() As String
			Dim trace As Text.StringBuilder = New Text.StringBuilder
			trace.Append("Ownership Trace:")
			Dim location As String, object0 As Object
			' Walking backwards lists the current owner first and the creator last.
			For i As Integer = mOwnershipList.Count - 1 To 0 Step -1
				object0 = mOwnershipList.Item(i)
				location = GetLocation(object0)
				trace.Append(vbLf & "   by " & location)
			Next
			Return trace.ToString
		End Function
	End Class
End Namespace
