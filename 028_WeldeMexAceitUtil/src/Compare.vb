Option Compare Text

#Region " Comparison "
Public Class Compare
	'''<summary>Compares 2 arrays of objects, member by member, to ensure that they are identical. Supports null arrays as well.</summary>
	Public Shared Function CompareObjectArrays(ByVal array0() As Object, ByVal array1() As Object) As Boolean
		' Nothing for either array, or for both, gives False.
		If Not array0 Is Nothing AndAlso Not array1 Is Nothing AndAlso array0.Length = array1.Length Then
			For i As Integer = 0 To array0.Length - 1
				If TypeOf array0(i) Is String AndAlso TypeOf array1(i) Is String Then
					' Option Compare Text makes this case-insensitive, so "ABC" matches "abc".
					If DirectCast(array0(i), String) <> DirectCast(array1(i), String) Then Return False
				Else
					' Other elements match only by reference, so two separately boxed 5s
					' differ. Two Nothing elements match.
					If array0(i) IsNot array1(i) Then Return False
				End If
			Next
		Else 'arrays are missing or do not match in length
			Return False
		End If 'if the arrays check out on all fields, then they are equal

		Return True
	End Function
	''' <summary>Returns an integer that reflects whether two byte arrays are equal, which one is larger, and the degree.</summary>
	''' <returns>
	'''     0 if the byte arrays are equal
	'''     a value less than zero if x is less than y (0 more than 0, -1 more than 1, etc).
	'''     a value greater than zero if x is greater than y
	'''     -1 if the array is null and the other array is not
	'''     +1 if the array is non-null and the other array is null
	''' </returns>
	Public Shared Function CompareByteArrays(ByVal x As Byte(), ByVal y As Byte()) As Integer
		'REM: When determining the larger of two arrays we're assuming that the first byte (array index 0)
		'REM: contains the MSB
		If x Is Nothing AndAlso Not y Is Nothing Then Return -1
		If Not x Is Nothing AndAlso y Is Nothing Then Return 1
		' Also covers both being Nothing.
		If x Is y Then Return 0 'arrays are equal
		' Length decides before content: a 3-byte x against a 5-byte y gives -2.
		If x.Length <> y.Length Then Return x.Length - y.Length
		'if we get here, the arrays are of the same length
		For i As Integer = 0 To x.Length - 1 'scan through every byte from left to right
			'when you find the first difference, stop examining the rest, return whatever that difference is
			If x(i) <> y(i) Then Return CInt(x(i)) - CInt(y(i))
		Next
		'if we got here, then the byte arrays are totally identical in content and length
		Return 0 'arrays are equal
	End Function
End Class
#End Region
