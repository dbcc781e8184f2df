Option Compare Text

''' <summary>
''' Shared numeric helpers for arrays and vectors. Inside this class the name Math means this class,
''' not System.Math, so framework routines are called as System.Math.Min, System.Math.Sqrt and so
''' on.
''' </summary>
Public Class Math
    ''' <summary>
    ''' Returns the first value above zero, scanning left to right: (0, -3, 7, 2) gives 7. If no
    ''' value is positive, control falls off the end and the function returns Integer's default, 0.
    ''' </summary>
    Public Shared Function AutoPositive(ByVal ParamArray values() As Integer) As Integer
        For Each value In values
            If value > 0 Then
                Return value
            End If
        Next
    End Function

    Public Shared Function Min(ByVal ParamArray values() As Double) As Double
        If values Is Nothing Then
            Return Double.NaN
        End If
        ' The ParamArray and count-only overloads fall through to the three-argument form,
        ' starting at index 0.
        Return Min(values, values.Length, 0)
    End Function

    Public Shared Function Min(ByVal values() As Double, ByVal count As Integer) As Double
        If values Is Nothing Then
            Return Double.NaN
        End If
        Return Min(values, count, 0)
    End Function

    ''' <summary>
    ''' Scans count elements from start and ignores NaN entries. The first real value seeds the
    ''' minimum, so (NaN, 4, 2) gives 2. The result stays NaN when count is 0 or every element is
    ''' NaN. The range is not clipped to the array, so start + count past the end raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function Min(ByVal values() As Double, ByVal count As Integer, ByVal start As Integer) As Double
        Dim minimum As Double = Double.NaN
        If values IsNot Nothing Then
            For index As Integer = start To start + count - 1
                Dim value As Double = values(index)
                If Not Double.IsNaN(value) Then
                    ' A NaN minimum means nothing has been taken yet, so the first non-NaN value
                    ' is accepted without a comparison.
                    If Double.IsNaN(minimum) OrElse (minimum > value) Then minimum = value
                End If
            Next
        End If
        Return minimum
    End Function

    Public Shared Function Max(ByVal ParamArray values() As Double) As Double
        If values Is Nothing Then
            Return Double.NaN
        End If
        Return Max(values, values.Length, 0)
    End Function

    Public Shared Function Max(ByVal values() As Double, ByVal count As Integer) As Double
        If values Is Nothing Then
            Return Double.NaN
        End If
        Return Max(values, count, 0)
    End Function

    ''' <summary>
    ''' Mirror of the three-argument Min. NaN entries are skipped, the first real value seeds the
    ''' result, and an all-NaN or empty range returns NaN. Indexes past the array end throw.
    ''' </summary>
    Public Shared Function Max(ByVal values() As Double, ByVal count As Integer, ByVal start As Integer) As Double
        Dim maximum As Double = Double.NaN
        If values IsNot Nothing Then
            For index As Integer = start To start + count - 1
                Dim value As Double = values(index)
                If Not Double.IsNaN(value) Then
                    If Double.IsNaN(maximum) OrElse (maximum < value) Then maximum = value
                End If
            Next
        End If
        Return maximum
    End Function

    Public Shared Function Sum(ByVal ParamArray values() As Double) As Double
        If values Is Nothing Then
            Return Double.NaN
        End If
        Return Sum(values, values.Length, 0)
    End Function

    Public Shared Function Sum(ByVal values() As Double, ByVal count As Integer) As Double
        If values Is Nothing Then
            Return Double.NaN
        End If
        Return Sum(values, count, 0)
    End Function

    ''' <summary>
    ''' Unlike Min and Max, the upper bound is clipped to values.Length, so an oversized count stops
    ''' at the array end. NaN entries are skipped. A range with no real value returns NaN, not 0, so
    ''' callers can tell "nothing to add" from a true zero total.
    ''' </summary>
    Public Shared Function Sum(ByVal values() As Double, ByVal count As Integer, ByVal start As Integer) As Double
        Dim total As Double = Double.NaN
        If values IsNot Nothing Then
            For index As Integer = start To System.Math.Min(start + count, values.Length) - 1
                Dim value As Double = values(index)
                If Not Double.IsNaN(value) Then
                    ' total stays NaN until the first real value, which replaces it instead of
                    ' being added to NaN.
                    If Not Double.IsNaN(total) Then
                        total += value
                    Else
                        total = value
                    End If
                End If
            Next
        End If
        Return total
    End Function

    Public Shared Function Sum(ByVal values() As Double, ByVal operation As MathOperation) As Double
        If values Is Nothing Then
            Return Double.NaN
        End If
        Return Sum(values, operation, values.Length, 0)
    End Function

    Public Shared Function Sum(ByVal values() As Double, ByVal operation As MathOperation, ByVal count As Integer) As Double
        If values Is Nothing Then
            Return Double.NaN
        End If
        Return Sum(values, operation, count, 0)
    End Function

    Public Shared Function Sum(ByVal values() As Double, ByVal operation As MathOperation, ByVal count As Integer, ByVal start As Integer) As Double
        If operation Is Nothing Then
            ' Nothing is cast to the delegate type so the call resolves to the delegate overload
            ' rather than back to this one. A null operator means the values are summed unchanged.
            Return Sum(values, CType(Nothing, MathOperation.OperatorDelegate), count, start)
        End If
        ' The overridable Calculate is bound as the delegate, so a Difference or Deviation
        ' subclass decides what is added for each element.
        Return Sum(values, AddressOf operation.Calculate, count, start)
    End Function

    ''' <summary>
    ''' The operator is applied only to non-NaN inputs, and a NaN that it returns is also skipped.
    ''' Example with Deviation(2) over {1, 3, NaN}: (1-2)² + (3-2)² = 2, which is the sum of squared
    ''' deviations about 2.
    ''' </summary>
    Public Shared Function Sum(ByVal values() As Double, ByVal operatorFunction As MathOperation.OperatorDelegate, ByVal count As Integer, ByVal start As Integer) As Double
        Dim total As Double = Double.NaN
        If values IsNot Nothing Then
            For index As Integer = start To System.Math.Min(start + count, values.Length) - 1
                Dim value As Double = values(index)
                If (operatorFunction IsNot Nothing) AndAlso Not Double.IsNaN(value) Then value = operatorFunction(value)
                If Not Double.IsNaN(value) Then
                    If Not Double.IsNaN(total) Then
                        total += value
                    Else
                        total = value
                    End If
                End If
            Next
        End If
        Return total
    End Function

    ''' <summary>
    ''' Adds vectors element by element. The result grows to the longest vector. Null vectors are
    ''' ignored, and NaN elements add nothing. Example: {1, NaN}, {2, 3, 4} gives {3, 3, 4}. With no
    ''' non-null vector the result is an empty array.
    ''' </summary>
    Public Shared Function Sum(ByVal ParamArray vectors As Double()()) As Double()
        Dim total() As Double = {}
        For Each vector In vectors
            If vector IsNot Nothing Then
                If total.Length < vector.Length Then
                    ' Preserve keeps the running totals, and the new tail positions start at 0, so
                    ' shorter earlier vectors act as zero-padded.
                    ReDim Preserve total(vector.Length - 1)
                End If
                For index As Integer = 0 To vector.Length - 1
                    If Not Double.IsNaN(vector(index)) Then
                        total(index) += vector(index)
                    End If
                Next
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Adds offsetVector shifted right by offset onto fixedVector. Example: offset 2, fixed {1, 1,
    ''' 1}, offsetVector {5, 5} gives length max(3, 4) = 4 and the result {1, 1, 6, 5}. A negative
    ''' offset drops the leading elements of offsetVector that would fall before index 0. NaN
    ''' elements contribute nothing.
    ''' </summary>
    Public Shared Function Sum(ByVal offset As Integer, ByVal fixedVector() As Double, ByVal offsetVector() As Double) As Double()
        Dim length As Integer = System.Math.Max(fixedVector.Length, offset + offsetVector.Length)
        If length > 0 Then
            Dim total(length - 1) As Double
            Dim index As Integer, offsetIndex As Integer
            For index = 0 To length - 1
                If (index < fixedVector.Length) AndAlso Not Double.IsNaN(fixedVector(index)) Then total(index) += fixedVector(index)
                ' offsetIndex maps a result position back into offsetVector. Positions outside
                ' offsetVector's range get nothing from it.
                offsetIndex = index - offset
                If (0 <= offsetIndex) AndAlso (offsetIndex < offsetVector.Length) AndAlso Not Double.IsNaN(offsetVector(offsetIndex)) Then total(index) += offsetVector(offsetIndex)
            Next
            Return total
        End If
        Return {}
    End Function

    ''' <summary>
    ''' Scales each element, and NaN stays NaN here. Null or empty input returns an empty array
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function Multiply(ByVal values() As Double, ByVal multiplier As Double) As Double()
        If (values Is Nothing) OrElse (values.Length = 0) Then Return {}
        Dim product(values.Length - 1) As Double
        For index As Integer = 0 To values.Length - 1
            product(index) = values(index) * multiplier
        Next
        Return product
    End Function

    ''' <summary>
    ''' Element-wise division follows IEEE rules, so a zero divisor yields infinities, or NaN for a
    ''' zero element. Null or empty input returns an empty array.
    ''' </summary>
    Public Shared Function Divide(ByVal values() As Double, ByVal divisor As Double) As Double()
        If (values Is Nothing) OrElse (values.Length = 0) Then Return {}
        Dim quotient(values.Length - 1) As Double
        For index As Integer = 0 To values.Length - 1
            quotient(index) = values(index) / divisor
        Next
        Return quotient
    End Function

    ''' <summary>
    ''' The first non-null vector is copied as the starting product, and each later vector
    ''' multiplies into it element by element. NaN elements of later vectors are skipped, but NaN in
    ''' the first vector is kept. Positions added by growth start at 0, so {2}, {4, 5} gives {8, 0},
    ''' while {2, 3}, {4} gives {8, 3}. If there are no non-null vectors, the result is Nothing.
    ''' </summary>
    Public Shared Function Multiply(ByVal ParamArray vectors As Double()()) As Double()
        Dim product() As Double
        For Each vector In vectors
            If vector IsNot Nothing Then
                If product Is Nothing Then
                    ReDim product(vector.Length - 1)
                    ' Copying keeps the caller's first vector unmodified by the later
                    ' multiplications.
                    vector.CopyTo(product, 0)
                Else
                    If product.Length < vector.Length Then
                        ReDim Preserve product(vector.Length - 1)
                    End If
                    For index As Integer = 0 To vector.Length - 1
                        If Not Double.IsNaN(vector(index)) Then
                            product(index) *= vector(index)
                        End If
                    Next
                End If
            End If
        Next
        Return product
    End Function

    ''' <summary>
    ''' The first non-null vector minus every later one, element by element, skipping NaN in later
    ''' vectors. {5, 5}, {1, 2, 3} gives {4, 3, -3}, because the grown third slot starts at 0. The
    ''' result is Nothing when every vector is null.
    ''' </summary>
    Public Shared Function Subtract(ByVal ParamArray vectors As Double()()) As Double()
        Dim difference() As Double
        For Each vector In vectors
            If vector IsNot Nothing Then
                If difference Is Nothing Then
                    ReDim difference(vector.Length - 1)
                    vector.CopyTo(difference, 0)
                Else
                    If difference.Length < vector.Length Then
                        ReDim Preserve difference(vector.Length - 1)
                    End If
                    For index As Integer = 0 To vector.Length - 1
                        If Not Double.IsNaN(vector(index)) Then
                            difference(index) -= vector(index)
                        End If
                    Next
                End If
            End If
        Next
        Return difference
    End Function

    ''' <summary>
    ''' Rescales the array in place so its NaN-skipping sum becomes target. Example: {1, 3} with
    ''' target 8 gives a multiplier of 2 and {2, 6}. Returns True when values were changed. When the
    ''' sum already equals target, it falls through to the default False. A zero sum cannot be
    ''' scaled, so it throws.
    ''' </summary>
    Public Shared Function Prorate(ByRef values() As Double, ByVal target As Double) As Boolean
        Dim sum As Double = Math.Sum(values)
        If sum = 0 Then Throw New InvalidOperationException("Zero sum vector")
        If target <> sum Then
            'Prorate the values
            Dim multiplier As Double = target / sum
            For index As Integer = 0 To values.Length - 1
                values(index) *= multiplier
            Next
            Return True
        End If
    End Function

#Region "Single Type LimitRange functions"
    ''' <summary>
    ''' Clamps value into min..max. The min test runs first, so with min &gt; max a value below min
    ''' returns min and any other value above max returns max.
    ''' </summary>
    Public Shared Function LimitRange(ByVal value As Integer, ByVal min As Integer, ByVal max As Integer) As Integer
        If value < min Then Return min
        If value > max Then Return max
        Return value
    End Function

    Public Shared Function LimitRange(ByVal value As Short, ByVal min As Short, ByVal max As Short) As Short
        If value < min Then Return min
        If value > max Then Return max
        Return value
    End Function


    Public Shared Function LimitRange(ByVal value As Long, ByVal min As Long, ByVal max As Long) As Long
        If value < min Then Return min
        If value > max Then Return max
        Return value
    End Function

    Public Shared Function LimitRange(ByVal value As Single, ByVal min As Single, ByVal max As Single) As Single
        If value < min Then Return min
        If value > max Then Return max
        Return value
    End Function

    ''' <summary>
    ''' Comparisons with NaN are false, so a NaN value passes through unchanged.
    ''' </summary>
    Public Shared Function LimitRange(ByVal value As Double, ByVal min As Double, ByVal max As Double) As Double
        If value < min Then Return min
        If value > max Then Return max
        Return value
    End Function

    Public Shared Function LimitRange(ByVal value As Decimal, ByVal min As Decimal, ByVal max As Decimal) As Decimal
        If value < min Then Return min
        If value > max Then Return max
        Return value
    End Function
#End Region

#Region "Single Type IIf functions"
    ''' <summary>
    ''' A typed conditional, so callers get the exact numeric type back without boxing to Object. As
    ''' with any function call, both parts are evaluated before the choice is made.
    ''' </summary>
    Public Shared Function IIf(ByVal expression As Boolean, ByVal truePart As Integer, ByVal falsePart As Integer) As Integer
        If expression Then Return truePart Else Return falsePart
    End Function

    Public Shared Function IIf(ByVal expression As Boolean, ByVal truePart As Short, ByVal falsePart As Short) As Short
        If expression Then Return truePart Else Return falsePart
    End Function

    Public Shared Function IIf(ByVal expression As Boolean, ByVal truePart As Long, ByVal falsePart As Long) As Long
        If expression Then Return truePart Else Return falsePart
    End Function

    Public Shared Function IIf(ByVal expression As Boolean, ByVal truePart As Double, ByVal falsePart As Double) As Double
        If expression Then Return truePart Else Return falsePart
    End Function

    Public Shared Function IIf(ByVal expression As Boolean, ByVal truePart As Single, ByVal falsePart As Single) As Single
        If expression Then Return truePart Else Return falsePart
    End Function

    Public Shared Function IIf(ByVal expression As Boolean, ByVal truePart As Decimal, ByVal falsePart As Decimal) As Decimal
        If expression Then Return truePart Else Return falsePart
    End Function
#End Region

    ''' <summary>
    ''' Inverts a square matrix by Gauss-Jordan elimination on an n × 2n working array whose right
    ''' half starts as the identity. Once the left half is reduced to the identity, the right half
    ''' holds the inverse. Example: diag(2, 4) gives diag(0.5, 0.25). A null matrix returns Nothing.
    ''' An empty or non-square matrix throws ArgumentException.
    ''' </summary>
    Public Shared Function Inverse(ByVal matrix(,) As Double) As Double(,)
        If matrix Is Nothing Then Return Nothing

        If matrix.GetLength(0) < 1 Then Throw New ArgumentException

        If matrix.GetLength(0) <> matrix.GetLength(1) Then Throw New ArgumentException

        Dim matrixOrder As Integer = matrix.GetLength(0)
        Dim working(matrixOrder - 1, (2 * matrixOrder) - 1) As Double
        Dim result(matrixOrder - 1, matrixOrder - 1) As Double
        Dim row As Integer

        For row = 1 To matrixOrder
            Dim column As Integer
            For column = 1 To matrixOrder
                ' Straight copy of the input into the left half of the working array; the caller's
                ' matrix is never altered.
                working(column - 1, row - 1) = matrix(column - 1, row - 1)

            Next column

        Next row
        Dim r As Integer

        'Create identity matrix
        For r = 1 To matrixOrder
            Dim c As Integer
            For c = 1 To matrixOrder
                If (r = c) Then
                    ' Column r + n - 1 of row c is the right-half identity entry.
                    working(c - 1, r + matrixOrder - 1) = 1
                Else
                    working(c - 1, r + matrixOrder - 1) = 0
                End If
            Next c
        Next r

        ' Loop through the columns looking for the biggest element
        Dim pivotRow As Integer = 0
        For col = 1 To matrixOrder
            ' Rows are exchanged only when the diagonal entry is exactly zero. The first later row
            ' with a non-zero entry in this column is used, and if none exists the matrix is
            ' singular.
            If (working(col - 1, col - 1) = 0) Then
                ' We have found a diagonal element of 0
                pivotRow = 0
                For row = col To matrixOrder
                    'Look for non-zero number below it
                    If (working(row - 1, col - 1) <> 0) Then
                        'Found one
                        pivotRow = row
                        Exit For
                    End If
                Next row

                If (pivotRow = 0) Then
                    ' The matrix has no solution, singular!
                    Throw New UserException("Cannot calculate inverse of matrix")
                Else
                    Dim num As Integer

                    'Swaprows
                    For num = col To matrixOrder * 2
                        Dim temp As Double = working(col - 1, num - 1)

                        working(col - 1, num - 1) = working(pivotRow - 1, num - 1)
                        working(pivotRow - 1, num - 1) = temp

                    Next num

                End If

            End If

            Dim workElement As Double
            workElement = working(col - 1, col - 1)

            Dim num1 As Integer

            ' Dividing the pivot row by its pivot makes the diagonal 1, which the later scale
            ' computation relies on.
            For num1 = col To matrixOrder * 2
                working(col - 1, num1 - 1) = working(col - 1, num1 - 1) / workElement
            Next num1

            Dim rowX As Integer

            ' Eliminates this column from every other row, both above and below, so no back
            ' substitution is needed afterwards.
            For rowX = 1 To matrixOrder
                ' When the pivot row is the last row, there are no rows left to clear.
                If (rowX = col And rowX = matrixOrder) Then Exit For

                If rowX = col And rowX < matrixOrder Then
                    ' The loop variable is stepped past the pivot row so it is not subtracted from
                    ' itself. The For statement then continues from the advanced value.
                    rowX = rowX + 1
                End If

                If (working(rowX - 1, col - 1) <> 0) Then
                    Dim scale As Double
                    ' The pivot is 1 after normalisation, so scale is just the row's entry in this
                    ' column.
                    scale = working(rowX - 1, col - 1) / working(col - 1, col - 1)

                    Dim numX As Integer

                    For numX = col To matrixOrder * 2
                        working(rowX - 1, numX - 1) = working(rowX - 1, numX - 1) - working(col - 1, numX - 1) * scale

                    Next numX

                End If

            Next rowX

        Next col

        Dim inverseRow As Integer

        ' The right half of the working array now holds the inverse.
        For inverseRow = 1 To matrixOrder
            Dim inverseColumn As Integer
            For inverseColumn = 1 To matrixOrder
                result(inverseRow - 1, inverseColumn - 1) = working(inverseRow - 1, matrixOrder + inverseColumn - 1)
            Next inverseColumn
        Next inverseRow

        Return result
    End Function

    ''' <summary>
    ''' Pearson's r over the paired elements up to the shorter array's length. Pairs where either
    ''' side is NaN are dropped. Fewer than three usable pairs, or zero variance in either series,
    ''' returns NaN.
    ''' </summary>
    Public Shared Function PearsonCorrelation(ByVal x() As Double, ByVal y() As Double) As Double
        Dim count As Integer
        Dim r As Double
        Dim xMean As Double, yMean As Double
        Dim numerator As Double, denominatorX As Double, denominatorY As Double, denominator As Double
        Dim xSum As Double, ySum As Double

        ' Resolves to this class's Integer IIf, so bound is the shorter length.
        Dim bound As Integer = IIf((x.Length < y.Length), x.Length, y.Length)
        For index As Integer = 0 To bound - 1
            If Not Double.IsNaN(x(index)) AndAlso Not Double.IsNaN(y(index)) Then
                count += 1
                xSum += x(index)
                ySum += y(index)
                numerator += x(index) * y(index)
                denominatorX += x(index) * x(index)
                denominatorY += y(index) * y(index)
            End If
        Next
        If count < 3 Then Return Double.NaN
        xMean = xSum / count
        yMean = ySum / count

        ' Uses the one-pass forms Sxy = Σxy − Σx·ȳ, Sxx = Σx² − Σx·x̄ and Syy = Σy² − Σy·ȳ.
        ' Example: x = {1, 2, 3}, y = {2, 4, 6} gives Sxy = 28 − 24 = 4, Sxx = 14 − 12 = 2 and Syy
        ' = 56 − 48 = 8, so r = 4 / (√2·√8) = 1.
        numerator = numerator - xSum * yMean
        denominatorX = denominatorX - xSum * xMean
        denominatorY = denominatorY - ySum * yMean

        ' The denominator is left at 0 unless both sums of squares are positive, which sends the
        ' result to the NaN branch.
        If (denominatorX > 0) And (denominatorY > 0) Then _
        denominator = System.Math.Sqrt(denominatorX) * System.Math.Sqrt(denominatorY)

        If denominator = 0 Then 'No correlation can be established
            Return Double.NaN
        Else
            Return numerator / denominator
        End If
    End Function

    ''' <summary>
    ''' Reads the numeric exponent written after Term in the part following the first '=' in
    ''' Equation. Example: "y = 3x^(2.5)" with Term "x" gives 2.5. Returns NaN when there is no '=',
    ''' Term is absent on the right, or Term is not followed by '^'. Only the first occurrence of
    ''' Term is examined.
    ''' </summary>
    Public Shared Function GetEquationExponent(ByRef Equation As String, ByRef Term As String) As Double
        If Equation = String.Empty OrElse Term = String.Empty Then Return Double.NaN
        Dim exponent As String = String.Empty
        Dim s() As String = Equation.Split(New Char() {"="c}, StringSplitOptions.None)
        If s.Length > 1 Then
            Dim local_part As String = s(1).Trim
            If local_part = String.Empty OrElse Not local_part.Contains(Term) Then
                Return Double.NaN
            End If

            Dim local_extract As String = local_part.Substring(local_part.IndexOf(Term) + Term.Length).Trim
            If local_extract.Length = 0 OrElse local_extract.Chars(0) <> "^"c Then
                Return Double.NaN
            End If

            Dim prev As Char
            ' Drops the '^' and any '(' characters after it. prev ends as the last character
            ' dropped.
            Do
                prev = local_extract.Chars(0)
                local_extract = local_extract.Remove(0, 1).Trim
            Loop Until local_extract.Length = 0 OrElse local_extract.Chars(0) <> "("
            While local_extract.Length > 0
                Dim current As Char = local_extract.Chars(0)
                Dim valid As Boolean = False
                If Char.IsDigit(current) Then
                    valid = True
                Else
                    Select Case current
                        Case "."c, "E"c, "e"c
                            valid = True
                        Case "+"c, "-"c
                            ' A sign is kept only right after an exponent letter or as the first
                            ' character taken, so "-2" and "1e-3" parse.
                            If (prev = "E"c) OrElse (prev = "e"c) OrElse (exponent.Length = 0) Then
                                valid = True
                            End If
                        ' Commas are consumed but not kept, so "1,000" is read as 1000.
                        Case ","c
                        Case Else
                            ' Any other character, such as ')', a space or another term, ends the
                            ' number.
                            Exit While
                    End Select
                End If
                If valid Then exponent &= current
                prev = current
                local_extract = local_extract.Remove(0, 1)
            End While
            If exponent <> String.Empty Then
                Return Convert.ToDouble(exponent)
            End If
        End If
        Return Double.NaN
    End Function

    ''' <summary>
    ''' Per-element transform used by the Sum overloads. The base Calculate returns its input, so
    ''' the base class adds values unchanged.
    ''' </summary>
    Public Class MathOperation
        Public Delegate Function OperatorDelegate(ByVal value As Double) As Double
        Public Overridable Function Calculate(ByVal value As Double) As Double
            Return value
        End Function
    End Class
    ''' <summary>
    ''' Each element minus a fixed reference, for summing offsets from a value such as a mean.
    ''' </summary>
    Public Class Difference : Inherits MathOperation
        Protected From As Double

        Public Sub New(ByVal from As Double)
            Me.From = from
        End Sub

        Public Overrides Function Calculate(ByVal value As Double) As Double
            Return value - Me.From
        End Function
    End Class
    ''' <summary>
    ''' Squared difference from From. Summed, this gives the sum of squared deviations that
    ''' variance-style formulas need.
    ''' </summary>
    Public Class Deviation : Inherits Difference
        Public Sub New(ByVal from As Double)
            MyBase.New(from)
        End Sub

        Public Overrides Function Calculate(ByVal value As Double) As Double
            Return System.Math.Pow(value - Me.From, 2)
        End Function
    End Class
    ''' <summary>
    ''' Picks or interpolates the k-th fraction from the first n elements. k = 1 maps to index 0 and
    ''' k = 0 maps to index n − 1, which suits data sorted largest first. A k outside 0..1 returns
    ''' Nothing, which converts to 0.
    ''' </summary>
    Public Shared Function GetPercentileValue(ByVal values() As Double, ByVal n As Integer, ByVal k As Double) As Double
        If k = 0 Then Return values(n - 1)
        If k = 1 Then Return values(0)
        If (0 < k) AndAlso (k < 1) Then
            Dim range As Double = k * (n - 1)
            ' Example: n = 5, k = 0.5 gives range 2 and Index 2. Since 0.5 is a whole multiple of
            ' 1/(n − 1) = 0.25, values(2) is returned directly.
            Dim Index As Integer = CInt(Fix(n - range)) - 1
            ' When k falls between grid steps, the result blends values(Index) and values(Index +
            ' 1). For n = 5, k = 0.6, Index is 1 and intPart is about 3.5, so the weights are
            ' about half and half.
            If (Index < n) AndAlso ((k Mod (1 / (n - 1))) > 0.000001) Then
                Dim intPart As Double = n * k + 0.5
                Dim Delta As Double = intPart - CInt(Fix(intPart))
                Return (Delta * values(Index)) + ((1 - Delta) * values(Index + 1))
            Else
                Return values(Index)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Binary search for value in the first n elements sorted largest first. Returns the fraction
    ''' of elements from the match to the end, (n − index) / n. Example: {9, 7, 5, 3, 1} with value
    ''' 7 gives 4/5 = 0.8.
    ''' </summary>
    Public Shared Function GetPercentile(ByVal values() As Double, ByVal n As Integer, ByVal value As Double) As Double
        Dim lowerIndex As Integer = 0 'Lowest element value
        Dim upperIndex As Integer = n - 1 'Highest element value
        Dim index As Integer = 0

        Do
            index = lowerIndex + ((upperIndex - lowerIndex) \ 2)
            If value = values(index) Then
                Return ((n - index) / n)
            ElseIf (index = lowerIndex) OrElse (index = upperIndex) Then
                If values(lowerIndex) < value Then
                    Return ((n - lowerIndex) / n)
                Else
                    Return ((n - upperIndex) / n)
                End If
            Else
                ' Smaller values lie to the right in descending order, so the lower bound moves
                ' up.
                If value < values(index) Then
                    lowerIndex = index
                Else
                    upperIndex = index
                End If
            End If
        Loop
    End Function

    ''' <summary>The scale that turns Random's fractions into whole numbers (AceEngine's random seeds).</summary>
    Public Const MaxRandNum As Integer = Integer.MaxValue
    ''' <summary>
    ''' A single shared generator, seeded once, so rapid successive calls do not repeat the same
    ''' time-based seed.
    ''' </summary>
    Private Shared ReadOnly sRandom As New System.Random()

    ''' <summary>A random fraction, at least 0 and under 1.</summary>
    Public Shared Function Random() As Double
        ' System.Random is not thread-safe, so the lock serialises concurrent callers and keeps
        ' the generator's internal state intact.
        SyncLock sRandom
            Return sRandom.NextDouble()
        End SyncLock
    End Function
End Class
