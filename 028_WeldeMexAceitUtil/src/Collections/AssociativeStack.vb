Namespace Collections

	''' <summary>
	'''   A stack collection that can be associated to values.
	''' </summary>
	Public Class AssociativeStack
		Inherits Stack

		''' <summary>
		'''   A place holder used in case the first item pushed is null.
		''' </summary>
		Private Class PlaceHolder
		End Class

		''' <summary>
		'''   A collection of values to be associated to items hierarchically.
		''' </summary>
		Private mAssociatedValues As New Hashtable()

		''' <summary>
		'''   Returns the value at the top of the stack.
		''' </summary>
		Public ReadOnly Property Value() As Object
			Get
				' For an array value this is its first element, and an empty array throws. A
				' non-array value is returned whole.
				Return Value(0)
			End Get
		End Property

		''' <summary>
		'''   Returns the value by index from the top of the stack.
		''' </summary>
		''' <returns>The requested value or Nothing if inactive.</returns>
		''' <exception cref="ArgumentOutOfRangeException">
		'''   Index is outside of current values size.
		''' </exception>
		Public ReadOnly Property Value(ByVal index As Integer) As Object
			Get
				' An empty stack or a Nothing key yields Nothing. MyBase.Peek is used so a
				' placeholder key still finds its value.
				If (0 < Count) Then
					Dim key = MyBase.Peek()
					If (Not key Is Nothing) Then
						Dim o As Object = mAssociatedValues(key)
						' Arrays come from the ParamArray Push and are indexed here. A single
						' value is returned for any index.
						If (TypeOf o Is System.Array) Then
							Dim a As System.Array = DirectCast(o, System.Array)
							If (0 <= index AndAlso index < a.Length) Then
								Return a.GetValue(index)
							Else
								Throw New ArgumentOutOfRangeException("index")
							End If
						Else
							Return o
						End If
					End If
				End If
			End Get
		End Property

		''' <summary>
		'''   Get the top item on the stack.
		''' </summary>
		''' <returns>The object on the top of the stack.</returns>
		Public Overrides Function Peek() As Object
			' The placeholder is hidden, so a null key reads back as Nothing.
			Dim obj As Object = MyBase.Peek()
			If (TypeOf obj Is PlaceHolder) Then
				Return Nothing
			Else
				Return obj
			End If
		End Function ' Peek

		''' <summary>
		'''   Get the top object on the stack and remove it.
		''' </summary>
		''' <returns>The ojbect found at the top of the stack.</returns>
		Public Overrides Function Pop() As Object
			Dim obj As Object = MyBase.Pop()
			If (Not obj Is Nothing) Then
				' Hashtable keys match by Equals, so equal keys pushed twice share one value, and
				' popping either one drops it.
				mAssociatedValues.Remove(obj)
			End If
			If (TypeOf obj Is PlaceHolder) Then
				Return Nothing
			Else
				Return obj
			End If
		End Function

		''' <summary>
		'''   Pops all of the objects up to and including the given object.
		''' </summary>
		''' <param name="key">Object to remove from stack.</param>
		''' <returns>The objects on the stack above the given object.</returns>
		Public Function PopTo(ByVal key As Object) As Object()
			' Pop sub values and disable items.
			Dim subKeys As Object() = New Object() {}
			' The matching key stays on the stack. Results are listed top first, a missing key
			' empties the stack, and nothing popped gives Nothing.
			While (0 < Count AndAlso Peek() IsNot key)
				ReDim Preserve subKeys(0 To subKeys.Length)
				subKeys(subKeys.Length - 1) = Pop()
			End While

			' Set return objects or Nothing.
			If (0 < subKeys.Length) Then
				Return subKeys
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		'''   Pops all of the objects up to and including the given object.
		''' </summary>
		''' <param name="keys">Objects to remove from stack.</param>
		''' <returns>The objects on the stack above the given object.</returns>
		Public Function PopTo(ByVal keys As ICollection) As Object()
			' Pop sub values and disable items.
			Dim subKeys As Object() = New Object() {}
			' Keys match by reference. A null collection matches nothing, so the whole stack is
			' popped.
			While (0 < Count AndAlso Not HasObject(keys, Peek()))
				ReDim Preserve subKeys(0 To subKeys.Length)
				subKeys(subKeys.Length - 1) = Pop()
			End While

			' Set return objects or Nothing.
			If (0 < subKeys.Length) Then
				Return subKeys
			Else
				Return Nothing
			End If

		End Function

		''' <summary>
		'''   Pushes an object on the stack.
		''' </summary>
		''' <param name="key">Object to push.</param>
		Public Overrides Sub Push(ByVal key As Object)
			' A plain push stores no value, and a Nothing key is pushed as is.
			MyBase.Push(key)
		End Sub ' Push

		''' <summary>
		'''   Pushes an object on the stack.
		''' </summary>
		''' <param name="key">Object to push.</param>
		''' <param name="value">Value to associate to item.</param>
		Public Overloads Sub Push(ByVal key As Object, ByVal value As Object)
			' Assign to place holder if null.
			If key Is Nothing Then
				' Hashtable rejects Nothing keys, so a new PlaceHolder stands in. Each PlaceHolder
				' is a distinct object.
				key = New PlaceHolder()
			End If

			' Push the key.
			MyBase.Push(key)

			' Push the associated value.
			mAssociatedValues(key) = value

		End Sub ' Push

		''' <summary>
		'''   Pushes an object on the stack.
		''' </summary>
		''' <param name="key">Object to push.</param>
		''' <param name="values">Values to associate to item.</param>
		Public Overloads Sub Push(ByVal key As Object, _
			ByVal ParamArray values As Object())
			' The cast routes the call to the (key, value) overload, so the whole array becomes
			' one value for Value(index). Without it, the call would resolve back to this
			' overload.
			Push(key, DirectCast(values, Object))

		End Sub ' Push

		''' <summary>
		'''   Returns true if the given collection contains the given object.
		''' </summary>
		''' <param name="collection">Collection to search.</param>
		''' <param name="o">Object to find.</param>
		''' <returns>True if the object is found in the collection.</returns>
		Private Function HasObject(ByVal collection As ICollection, _
			ByVal o As Object) As Boolean
			If Not collection Is Nothing Then
				Dim key As Object
				For Each key In collection
					' Objects are compared by reference, not by Equals.
					If (o Is key) Then
						Return True
					End If
				Next
			End If
			Return False
		End Function ' HasObject

	End Class

End Namespace
