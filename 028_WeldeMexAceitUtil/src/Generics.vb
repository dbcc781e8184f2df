Option Compare Text

Public Class Generics

	'*
	'* METHODS
	'*
	Public Delegate Sub OperationDelegate(Of T)(ByVal item As T)
	Public Delegate Function SelectionDelegate(Of T)(ByVal item As T) As Boolean


	''' <summary>
	''' If a truepart, otherwise falsepart
	''' </summary>
	Public Shared Function IIf(Of T)(ByVal expression As Boolean, ByVal truePart As T) As T
		' The false value is Nothing, which is the default of T, so 0 for numbers. Both values are
		' evaluated before the call, unlike with the If operator.
		Return IIf(Of T)(expression, truePart, Nothing)
	End Function
	Public Shared Function IIf(Of T)(ByVal expression As Boolean, ByVal truePart As T, ByVal falsePart As T) As T
		If expression Then
			Return truePart
		Else
			Return falsePart
		End If
	End Function

	''' <summary>
	''' Resize with default
	''' </summary>
	Public Shared Sub Resize(Of T)(ByVal list As List(Of T), ByVal count As Integer, ByVal [default] As T)
		'* Validate
		If count <= 0 Then
			' Zero or a negative count empties the list without an error.
			list.Clear()

			'* Shrink
		ElseIf count < list.Count Then
			list.RemoveRange(count, list.Count - count)

			'* Grow
		ElseIf count > list.Count Then
			Do While list.Count < count
				' The same default is added to every new slot; for a reference type, they all
				' share one object.
				list.Add([default])
			Loop
		End If
	End Sub
	Public Shared Sub Resize(Of T As New)(ByVal list As List(Of T), ByVal count As Integer)
		'* Validate
		If count <= 0 Then
			list.Clear()

			'* Shrink
		ElseIf count < list.Count Then
			list.RemoveRange(count, list.Count - count)

			'* Grow
		ElseIf count > list.Count Then
			Do While list.Count < count
				' Each new slot gets its own instance.
				list.Add(New T)
			Loop
		End If
	End Sub


	''' <summary>
	''' Combines primary with alternates if necessary
	''' </summary>
	''' <param name="primary">Primary option</param>
	''' <param name="alternates">Alternates in sequential order of preference</param>
	''' <returns>First non-nothing value, or Nothing</returns>
	Public Shared Function AutoSelect(Of T)(ByVal primary As T, ByVal ParamArray alternates() As T) As T
		'* Return primary
		If primary IsNot Nothing Then
			' For a value type T, nothing is ever Nothing, so primary is returned even when it is
			' zero.
			Return primary
		End If

		'* Find first
		For Each alternate As T In alternates
			If alternate IsNot Nothing Then
				Return alternate
			End If
		Next

		'* Return
		Return Nothing
	End Function


	''' <summary>
	''' Combines primary with alternates if necessary
	''' </summary>
	''' <param name="selects">The selection delegate</param>
	''' <param name="primary">Primary option</param>
	''' <param name="alternates">Alternates in sequential order of preference</param>
	''' <returns>First non-nothing value, or Nothing</returns>
	Public Shared Function AutoSelect(Of T)(ByVal selects As SelectionDelegate(Of T), ByVal primary As T, ByVal ParamArray alternates() As T) As T
		'* Validate
		If selects Is Nothing Then
			' A missing selector gives the default of T rather than an exception.
			Return Nothing
		End If

		'* Return primary
		If selects(primary) Then
			Return primary
		End If

		'* Find first
		For Each alternate As T In alternates
			' The selector is also handed Nothing values and must cope with them.
			If selects(alternate) Then
				Return alternate
			End If
		Next

		'* Return
		Return Nothing
	End Function


	''' <summary>
	''' Runs the specified operation against all items in the collection
	''' </summary>
	''' <param name="operation">The operation</param>
	''' <param name="items">The items</param>
	Public Shared Sub Run(Of T)(ByVal operation As OperationDelegate(Of T), ByVal ParamArray items() As T)
		Run(Of T)(operation, CType(items, IEnumerable(Of T)))
	End Sub


	''' <summary>
	''' Runs the specified operation against all items in the collection
	''' </summary>
	''' <param name="operation">The operation</param>
	''' <param name="items">The items</param>
	Public Shared Sub Run(Of T)(ByVal operation As OperationDelegate(Of T), ByVal items As IEnumerable(Of T))
		For Each item As T In items
			operation(item)
		Next
	End Sub

End Class
