' Tracks COM objects in a shared table that maps each object to a ComReference recording its
' creator and current owner, and releases objects through Marshal.ReleaseComObject. Register
' records the calling method as creator. AssignOwnership passes the object on only when the
' caller, or the owner supplied, is the current owner; giving no assignee drops the object from
' the table. Release removes the entry no matter who calls it and always releases the object,
' while ReleaseBlind releases it without touching the table.
Imports System.Reflection

Namespace Com
	Public Class ComObjects
		Shared sObjectMap As Hashtable = New Hashtable
		Public Shared Sub Register(ByVal o As Object, ByVal name As String)
			If Not o Is Nothing Then
				Dim owner As MethodBase = Runtime.GetCallingMethod()

				' Registering an object again keeps its first record, and the repeat call's name
				' and caller are not stored.
				If Not sObjectMap.ContainsKey(o) Then
					Dim reference As ComReference = New ComReference(name, owner)
					sObjectMap.Add(o, reference)
				Else
					Dim reference As ComReference = DirectCast(sObjectMap(o), ComReference)
				End If
			End If
		End Sub
		''' <summary>
		''' An object that is Nothing or unregistered falls through to the default False.
		''' </summary>
		Public Shared Function IsRegistered(ByVal o As Object) As Boolean
			If Not (o Is Nothing) AndAlso sObjectMap.ContainsKey(o) Then
				Return True
			End If
		End Function
		Public Shared Function HasOwnership(ByVal o As Object) As Boolean
			If Not o Is Nothing AndAlso sObjectMap.ContainsKey(o) Then
				Dim reference As ComReference = DirectCast(sObjectMap(o), ComReference)
				If Not reference Is Nothing Then
					' The method that called HasOwnership is compared by reference with the
					' current owner.
					Return reference.HasCurrentOwnership(Runtime.GetCallingMethod())
				End If
			End If
		End Function
		Public Shared Function HasOwnership(ByVal o As Object, ByVal claimant As Object) As Boolean
			If Not o Is Nothing AndAlso sObjectMap.ContainsKey(o) Then
				Dim reference As ComReference = DirectCast(sObjectMap(o), ComReference)
				If Not reference Is Nothing Then
					Return reference.HasCurrentOwnership(claimant)
				End If
			End If
		End Function
		Public Shared Sub AssignOwnership(ByVal o As Object, ByVal assignee As Object)
			' The calling method is captured here in the public overload and passed down, so the
			' private overload checks the code that called AssignOwnership.
			AssignOwnership(o, assignee, Nothing, Runtime.GetCallingMethod())
		End Sub
		Public Shared Sub AssignOwnership(ByVal o As Object, ByVal assignee As Object, ByVal owner As Object)
			AssignOwnership(o, assignee, owner, Runtime.GetCallingMethod())
		End Sub
		Private Shared Sub AssignOwnership(ByVal o As Object, ByVal assignee As Object, ByVal owner As Object, ByVal callingMethod As MethodBase)
			If Not o Is Nothing AndAlso sObjectMap.ContainsKey(o) Then
				Dim reference As ComReference = DirectCast(sObjectMap(o), ComReference)
				' If neither the caller nor the owner is the current owner, nothing changes, even
				' for prior owners.
				If Not reference.HasCurrentOwnership(callingMethod) AndAlso Not reference.HasCurrentOwnership(owner) Then
					If reference.HasPriorOwnership(callingMethod) Then
						'This may be an error, but in many cases, prior owners benefit from the ability of the
						'object in question to turn the lights off on the way out.
					ElseIf reference.HasPriorOwnership(owner) Then
						'do nothing
					End If
				Else
					If Not assignee Is Nothing Then
						reference.AssignOwnership(assignee)
					Else
						' With no assignee, tracking ends without releasing the COM object.
						sObjectMap.Remove(o)
					End If
				End If
			End If
		End Sub
		Public Shared Sub Release(ByVal o As Object)
			Release(o, Nothing, Runtime.GetCallingMethod())
		End Sub
		Public Shared Sub Release(ByVal o As Object, ByVal owner As Object)
			Release(o, owner, Runtime.GetCallingMethod())
		End Sub
		Private Shared Sub Release(ByVal o As Object, ByVal owner As Object, ByVal callingMethod As MethodBase)
			If Not o Is Nothing Then
				Try
					If sObjectMap.ContainsKey(o) Then
						Dim reference As ComReference = DirectCast(sObjectMap(o), ComReference)
						' Unlike AssignOwnership, these checks change nothing here: the entry is
						' removed no matter who calls.
						If Not reference.HasCurrentOwnership(callingMethod) AndAlso Not reference.HasCurrentOwnership(owner) Then
							If reference.HasPriorOwnership(callingMethod) Then
								'This may be an error, but in many cases, prior owners benefit from the ability of the
								'object in question to turn the lights off on the way out.
							ElseIf reference.HasPriorOwnership(owner) Then
								'do nothing
							End If
						End If

						sObjectMap.Remove(o)
					End If
				Finally
					' Placed in Finally so the COM object is released even if the table lookup or
					' cast throws.
					System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
				End Try
			End If
		End Sub
		Public Shared Sub ReleaseBlind(ByVal o As Object)
			If Not o Is Nothing Then
				' Any table entry is left in place, so IsRegistered still reports the object
				' afterwards.
				System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
			End If
		End Sub
	End Class
End Namespace
