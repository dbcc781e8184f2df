Option Compare Text

#If Not _MyType = "Empty" Then

Imports System.Drawing
Imports WeldeMex.Aceit.Util.Generics
Imports WeldeMex.Aceit.Util.Collections

''' <summary>
'''   Array utility methods.
''' </summary>
Public Class Array

	''' <summary>
	'''   Compares values in two single dimensional, non-null, arrays to
	'''   determine equality. If either array is null or they are not of
	'''   equal length, this method will return false.  Otherwise, it
	'''   will test each value sequentially and return false if a
	'''   difference is found.
	''' </summary>
	''' <param name="array0">
	'''   First of two arrays to compare.
	''' </param>
	''' <param name="array1">
	'''   Second of two arrays to compare.
	''' </param>
	''' <returns>
	'''   True if and only if the two arrays have the same length and
	'''   each value pair test as equal.
	''' </returns>
	Public Shared Function CompareArrays(ByVal array0 As Object(), _
		ByVal array1 As Object()) As Boolean

		' A null array or a length mismatch gives False. Two empty arrays give True.
		If (Not array0 Is Nothing AndAlso Not array1 Is Nothing) AndAlso _
		   array0.Length = array1.Length Then
			Dim index As Integer
			For index = 0 To array0.Length - 1
				' Under Option Compare Text, <> ignores case here, so "Abc" and "ABC" count as
				' equal.
				If (TypeOf array0(index) Is String AndAlso _
					TypeOf array1(index) Is String) Then
					If (DirectCast(array0(index), String) <>
							DirectCast(array1(index), String)) Then
						Return False
					End If
				ElseIf (TypeOf array0(index) Is IComparable) Then
					' Each element of array0 is compared against the matching element of
					' array1. A Nothing in array0 is not IComparable and takes the reference
					' test below.
					Try
						If (DirectCast(array0(index), IComparable).CompareTo( _
								array1(index)) <> 0) Then
							Return False
						End If
					Catch ex As System.ArgumentException
						Return False
					End Try
				Else
					' Objects here are compared by reference, so two distinct objects with
					' equal contents count as different. Two Nothing elements match.
					If (Not array0(index) Is array1(index)) Then
						Return False
					End If
				End If
			Next
		Else
			Return False
		End If

		Return True
	End Function

	''' <summary>
	'''   Compares values in two single dimensional, non-null, strongly
	'''   type arrays to determine equality. If either array is null or
	'''   they are not of equal length, this method will return false.
	'''   Otherwise, it will test each value sequentially and return
	'''   false if a difference is found.
	''' </summary>
	''' <param name="array0">
	'''   First of two arrays to compare.
	''' </param>
	''' <param name="array1">
	'''   Second of two arrays to compare.
	''' </param>
	''' <returns>
	'''   True if and only if the two arrays have the same length and
	'''   each value pair test as equal.
	''' </returns>
	Public Shared Function CompareArrays(Of T As IComparable)( _
		ByVal array0 As T(), ByVal array1 As T()) As Boolean

		If (Not array0 Is Nothing AndAlso Not array1 Is Nothing) AndAlso _
		   array0.Length = array1.Length Then
			Dim index As Integer
			For index = 0 To array0.Length - 1
				' A Nothing in array0 matches only a Nothing in array1. A Nothing in array1
				' alone goes to array0's CompareTo.
				If (Not array0(index) Is Nothing) Then
					If (array0(index).CompareTo(array1(index)) <> 0) Then
						Return False
					End If
				ElseIf (Not array1(index) Is Nothing) Then
					Return False
				End If
			Next
		Else
			Return False
		End If

		Return True
	End Function

	''' <summary>
	'''   Creates an array with the given dimensions filled with equal
	'''   values.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of values.
	''' </typeparam>
	''' <param name="count">
	'''   Number of values.
	''' </param>
	''' <param name="value">
	'''   Value to fill array.
	''' </param>
	''' <returns>
	'''   A one dimensional array filled with the given count of
	'''   matching values.
	''' </returns>
	Public Shared Function CreateArray(Of T)( _
		ByVal count As Integer, ByVal value As T) As T()

		' A zero or negative count returns an empty array rather than throwing.
		If (0 < count) Then
			Dim values(0 To count - 1) As T
			Dim index As Integer
			For index = 0 To count - 1
				' For reference types every slot holds the same instance.
				values(index) = value
			Next
			Return values
		Else
			Return New T() {}
		End If
	End Function ' CreateArray

	''' <summary>
	'''   Creates an array with the given dimensions filled with equal
	'''   values.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of values.
	''' </typeparam>
	''' <param name="size">
	'''   Dimensions of array.
	''' </param>
	''' <param name="value">
	'''   Value to fill array.
	''' </param>
	''' <returns>
	'''   A two dimensional array filled with the given count of matching
	'''   values.
	''' </returns>
	Public Shared Function CreateArray(Of T)( _
		ByVal size As Size, ByVal value As T) As T(,)

		' Width becomes the row count and Height the column count, so Size(3, 2) gives
		' values(0 To 2, 0 To 1).
		Return CreateArray(Of T)(size.Width, size.Height, value)
	End Function ' CreateArray

	''' <summary>
	'''   Creates an array with the given dimensions filled with equal
	'''   values.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of values.
	''' </typeparam>
	''' <param name="rows">
	'''   Number of rows.
	''' </param>
	''' <param name="columns">
	'''   Number of columns.
	''' </param>
	''' <param name="value">
	'''   Value to fill array.
	''' </param>
	''' <returns>
	'''   A two dimensional array filled with the given count of matching
	'''   values.
	''' </returns>
	Public Shared Function CreateArray(Of T)( _
		ByVal rows As Integer, ByVal columns As Integer, _
		ByVal value As T) As T(,)

		' Unlike the one-dimensional overload, this has no count check. Zero rows or columns
		' give an empty dimension.
		Dim values(0 To rows - 1, 0 To columns - 1) As T
		Dim row As Integer
		Dim column As Integer
		For row = 0 To rows - 1
			For column = 0 To columns - 1
				values(row, column) = value
			Next
		Next
		Return values
	End Function

	''' <summary>
	'''   Creates an index array of the given size.
	''' </summary>
	''' <param name="count">
	'''   Number of indices to create.
	''' </param>
	''' <returns>The created array.</returns>
	Public Shared Function CreateIndexArray(ByVal count As Integer) As Integer()
		' A count of 4 gives {0, 1, 2, 3}.
		If (0 < count) Then
			Dim indices(0 To count - 1) As Integer
			Dim index As Integer
			For index = 0 To count - 1
				indices(index) = index
			Next
			Return indices
		Else
			Return New Integer() {}
		End If
	End Function ' CreateIndexArray

	''' <summary>
	'''   Returns an identity matrix.
	''' </summary>
	''' <param name="count">
	'''   Dimension of identity matrix.
	''' </param>
	''' <returns>
	'''   A two dimensional, square, matrix <paramref name="count" />
	'''   wide and high that contains 1s for matching row column pairs
	'''   and NaNs everywhere else.
	''' </returns>
	Public Shared Function CreateIdentityMatrix(ByVal count As Integer) As Double(,)
		' Off-diagonal cells are NaN, not 0. A count of 2 gives {{1, NaN}, {NaN, 1}}.
		Dim values(count - 1, count - 1) As Double
		Dim row As Integer, column As Integer
		For row = 0 To count - 1
			For column = 0 To count - 1
				If (row = column) Then
					values(row, column) = 1
				Else
					values(row, column) = Double.NaN
				End If
			Next
		Next
		Return values
	End Function ' CreateIdentityMatrix

	''' <summary>
	'''   Inverts an array of index values.
	''' </summary>
	''' <param name="indices">
	'''   Index values to invert.
	''' </param>
	''' <returns>
	'''   An array <see cref="indices" /> wide where <see cref="indices" /> values
	'''   serve as indices and the position values are their
	'''   corresponding values.
	''' </returns>
	Public Shared Function ConvolveIndices(ByVal indices As Integer()) _
		As Integer()
		' Null or empty input falls out of the function, so the result is Nothing.
		If (Not indices Is Nothing AndAlso 0 < indices.Length) Then
			Dim convolvedIndices(indices.Length - 1) As Integer
			Dim index As Integer
			For index = 0 To indices.Length - 1
				' The input must hold each of 0 to n-1 once, and a value outside that range
				' throws. For example, {2, 0, 1} gives {1, 2, 0}.
				convolvedIndices(indices(index)) = index
			Next
			Return convolvedIndices
		End If
	End Function ' ConvolveIndices

	''' <summary>
	'''   Remaps an array based on the given indices against the array.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of values in the array.
	''' </typeparam>
	''' <param name="values">
	'''   Values to remap.
	''' </param>
	''' <param name="indices">
	'''   Indices to remapping values.
	''' </param>
	''' <returns>
	'''   An array that is <see cref="indices" /> wide whose value are
	'''   found at the index values of the given <paramref name="values" />
	'''   array.
	''' </returns>
	Public Shared Function RemapArray(Of T)(ByVal values As T(), ByVal indices As Integer()) As T()
		' The result length follows indices, not values, and entries may repeat or be skipped.
		' Values {a, b, c} with indices {2, 2, 0} give {c, c, a}.
		Dim remappedValues(0 To indices.Length - 1) As T
		Dim index As Integer
		For index = 0 To indices.Length - 1
			remappedValues(index) = values(indices(index))
		Next
		Return remappedValues
	End Function

	''' <summary>
	'''   Remaps an grid of values by two sets of indices.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of values.
	''' </typeparam>
	''' <param name="values">
	'''   Values to remap.
	''' </param>
	''' <param name="indices1">
	'''   First set of indices.
	''' </param>
	''' <param name="indices2">
	'''   Second set of indices.
	''' </param>
	''' <returns>
	'''   Values at <paramref name="indices1" /> rows and
	'''   <paramref name="indices2" /> columns.
	''' </returns>
	Public Shared Function RemapArray(Of T)(ByVal values As T(,), _
		ByVal indices1 As Integer(), ByVal indices2 As Integer()) As T(,)

		Dim remappedValues(0 To indices1.Length - 1, _
			0 To indices2.Length - 1) As T
		Dim index1 As Integer, sourceRow As Integer, index2New As Integer
		For index1 = 0 To indices1.Length - 1
			' Result cell (i, j) is values(indices1(i), indices2(j)): indices1 picks source
			' rows and indices2 picks source columns.
			sourceRow = indices1(index1)
			For index2New = 0 To indices2.Length - 1
				remappedValues(index1, index2New) = _
					values(sourceRow, indices2(index2New))
			Next
		Next
		Return remappedValues
	End Function

	''' <summary>
	'''   Removes items from an array.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of items.
	''' </typeparam>
	''' <param name="array">
	'''   Source array.
	''' </param>
	''' <param name="items">
	'''   Items to remove.
	''' </param>
	''' <returns>
	'''   The original <paramref name="array" /> less the <paramref
	'''   name="items"/> (or subset of items).
	''' </returns>
	Public Shared Function Remove(Of T)(ByVal array As T(), _
		ByVal ParamArray items As T()) As T()

		' The source array is copied, so it stays untouched. List.Remove drops only the first
		' match, so {1, 2, 1} less 1 gives {2, 1}.
		Dim list As New List(Of T)(array)
		Dim item As T
		For Each item In items
			list.Remove(item)
		Next
		Return list.ToArray()
	End Function

	''' <summary>
	'''   Combines two or more arrays into a single array of unique items.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of item.
	''' </typeparam>
	''' <param name="arrays">
	'''   Source arrays.
	''' </param>
	''' <returns>
	'''   A single output array.
	''' </returns>
	Public Shared Function Combine(Of T)( _
		ByVal ParamArray arrays As T()()) As T()

		Dim list As New List(Of T)()
		Dim array As T(), item As T
		For Each array In arrays
			' Nothing arrays are skipped. First-seen order is kept, and the Contains test
			' makes the cost grow with the square of the item count.
			If (Not array Is Nothing) Then
				For Each item In array
					If (Not list.Contains(item)) Then
						list.Add(item)
					End If
				Next
			End If
		Next
		Return list.ToArray()
	End Function

	''' <summary>
	'''   Extracts all of the items of a given type from the given
	'''   collection of items.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of items to extract.
	''' </typeparam>
	''' <param name="items">
	'''   Items to select.
	''' </param>
	''' <returns>
	'''   An array of all of the <paramref name="items" /> that match the
	'''   generic method type.
	''' </returns>
	Public Shared Function GetArray(Of T)( _
		ByVal items As IEnumerable) As T()

		' The typed Nothing means no filter, and it makes the call resolve to the (selector,
		' IEnumerable) overload.
		Return GetArray(Of T)( _
			CType(Nothing, SelectionDelegate(Of T)), items)
	End Function ' GetArray

	''' <summary>
	'''   Selects items of a given type from the given collection of
	'''   items.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of items to extract.
	''' </typeparam>
	''' <param name="selects">
	'''   Method to determine whether a item is selected.
	''' </param>
	''' <param name="items">
	'''   Items to select.
	''' </param>
	''' <returns>
	'''   An array of all of the <paramref name="items" /> that match the
	'''   generic method type and are selected by the given
	'''   <paramref name="selects" /> method.
	''' </returns>
	Public Shared Function GetArray(Of T)( _
		ByVal selects As SelectionDelegate(Of T), _
		ByVal ParamArray items As Object()) As T()

		' The cast to IEnumerable sends the call to the IEnumerable overload. Left as
		' Object(), it would resolve back to this overload.
		Return GetArray(Of T)(selects, DirectCast(items, IEnumerable))
	End Function ' GetArray

	''' <summary>
	'''   Selects items of a given type from the given collection of
	'''   items.
	''' </summary>
	''' <typeparam name="T">
	'''   Type of items to extract.
	''' </typeparam>
	''' <param name="selects">
	'''   Method to determine whether a item is selected.
	''' </param>
	''' <param name="items">
	'''   Items to select.
	''' </param>
	''' <returns>
	'''   An array of all of the <paramref name="items" /> that match the
	'''   generic method type and are selected by the given
	'''   <paramref name="selects" /> method.
	''' </returns>
	Public Shared Function GetArray(Of T)( _
		ByVal selects As SelectionDelegate(Of T), _
		ByVal items As IEnumerable) As T()

		Dim selections As New List(Of T)()

		If (Not items Is Nothing) Then
			For Each o As Object In items
				' The type test drops Nothing elements and elements of other types. A null
				' selector keeps every element of type T.
				If (TypeOf o Is T) Then
					Dim item As T = DirectCast(o, T)
					If (selects Is Nothing OrElse _
						selects.Invoke(item)) Then
						selections.Add(item)
					End If
				End If
			Next
		End If

		Return selections.ToArray()
	End Function ' GetArray

	''' <summary>
	'''   Returns true if the given value is found inside the given
	'''   array.
	''' </summary>
	''' <typeparam name="T">
	'''   Generic type for collection and value.
	''' </typeparam>
	''' <param name="array">
	'''   Array of the generic type T.
	''' </param>
	''' <param name="value">
	'''   Value of the generic type T.
	''' </param>
	''' <param name="comparer">
	'''   Comparer to apply to the array values against the give value.
	''' </param>
	''' <returns>
	'''   True if and only if <paramref name="comparer" /> is not-null and
	'''   the collection contains at least one item that compares equal to
	'''   the given value.
	''' </returns>
	Public Shared Function Contains(Of T)(ByVal array As T(), _
		ByVal value As T, ByVal comparer As IComparer) As Boolean

		' Without a comparer the result is always False, even when the value is present. A
		' null array throws in For Each.
		If (Not comparer Is Nothing) Then
			Dim item As T
			For Each item In array
				If (comparer.Compare(item, value) = 0) Then
					Return True
				End If
			Next
		End If

		Return False
	End Function

	''' <summary>
	'''   Tests for empty array (includes null array reference or
	'''   Nothing).
	''' </summary>
	''' <typeparam name="T">
	'''   Type of items in the array.
	''' </typeparam>
	''' <param name="array">
	'''   One dimensional array.
	''' </param>
	''' <returns>
	'''   True if and only if the array reference is nothing or its
	'''   length is zero.
	''' </returns>
	Public Shared Function IsEmpty(Of T)(ByVal array As T()) As Boolean
		Return (array Is Nothing OrElse 0 = array.Length)
	End Function ' IsEmpty

End Class

#End If
