Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms

Public Class Convert

    Public Delegate Function StringParserDelegate(Of T)(ByVal value As String) As T
    Public Delegate Function ToStringDelegate(Of T)(ByVal item As T) As String

#Region "To Boolean ..."

    ''' <summary>
    ''' Boolean.Parse accepts only the words True and False, in any case and ignoring surrounding
    ''' whitespace. A null string or any other text, such as "yes" or "1", gives False instead of an
    ''' exception.
    ''' </summary>
    Public Shared Function ToBoolean(ByVal value As String) As Boolean
        Try
            Return Boolean.Parse(value)
        Catch ae As ArgumentNullException
            Return False
        Catch fe As FormatException
            Return False
        End Try
    End Function

    Public Shared Function ToBoolean(ByVal value As TriState) As Boolean
        Return ToBoolean(value, False)
    End Function

    ''' <summary>
    ''' TriState.True and TriState.False map directly. Every other value, including Default and
    ''' numbers that match no named member, falls back to the supplied default.
    ''' </summary>
    Public Shared Function ToBoolean(ByVal value As TriState, _
                                     ByVal [default] As Boolean) As Boolean
        If value = TriState.True Then
            Return True
        ElseIf value = TriState.False Then
            Return False
        Else
            Return [default]
        End If
    End Function

    ''' <summary>
    ''' Only Checked gives True, so Indeterminate counts as False.
    ''' </summary>
    Public Shared Function ToBoolean(ByVal value As CheckState) As Boolean
        Return (value = CheckState.Checked)
    End Function

#End Region

#Region " To Decimal Types "

    ''' <summary>
    ''' IsNumeric guards Val, which reads the leading number with a period as the decimal separator.
    ''' Anything non-numeric, including Nothing, returns Nothing, which for a Double is 0.
    ''' </summary>
    Public Shared Function ToDouble(ByVal value As Object) As Double
        If IsNumeric(value) Then
            Return Val(value)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Unlike the Object overload, failure is reported as NaN rather than 0, and Double.Parse
    ''' follows the current culture. ToString(Double) turns NaN back into an empty string, so empty
    ''' text round-trips. Only null and format errors are caught here.
    ''' </summary>
    Public Shared Function ToDouble(ByVal value As String) As Double
        Try
            If Not value Is Nothing AndAlso value.Length > 0 Then
                Return Double.Parse(value)
            Else : Return Double.NaN
            End If
        Catch ae As ArgumentNullException
            Return Double.NaN
        Catch fe As FormatException
            Return Double.NaN
        End Try
    End Function

    Public Shared Function ToDecimal(ByVal value As Object) As Decimal
        If IsNumeric(value) Then
            Return Val(value)
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region " To Integer Types "

    ''' <summary>
    ''' Val returns a Double that is narrowed implicitly with banker's rounding, so "2.5" becomes 2
    ''' and "3.5" becomes 4. Non-numeric input gives 0, and a value beyond Integer range makes the
    ''' conversion throw.
    ''' </summary>
    Public Shared Function ToInteger(ByVal value As Object) As Integer
        If IsNumeric(value) Then
            Return Val(value)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function ToInteger(ByVal value As String) As Integer
        Return ToInteger(value, 0)
    End Function

    ''' <summary>
    ''' Empty, null or non-integer text such as "1.5" returns defaultValue. Integer.Parse's
    ''' OverflowException, for example on "9999999999", is not caught and reaches the caller.
    ''' </summary>
    Public Shared Function ToInteger(ByVal value As String, _
                                     ByVal defaultValue As Integer) As Integer
        Try
            If Not value Is Nothing AndAlso value.Length > 0 Then
                Return Integer.Parse(value)
            Else : Return defaultValue
            End If
        Catch ae As ArgumentNullException
            Return defaultValue
        Catch fe As FormatException
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Same Val-and-narrow path as ToInteger(Object), but to Short, so numbers outside -32768 to
    ''' 32767 make the conversion throw.
    ''' </summary>
    Public Shared Function ToShort(ByVal value As Object) As Short
        If IsNumeric(value) Then
            Return Val(value)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function ToShort(ByVal value As String) As Short
        Return ToShort(value, 0)
    End Function

    ''' <summary>
    ''' Mirrors ToInteger(String, Integer) for Short. Out-of-range text raises OverflowException,
    ''' which is not among the caught exceptions.
    ''' </summary>
    Public Shared Function ToShort(ByVal value As String, _
                                   ByVal defaultValue As Short) As Short
        Try
            If Not value Is Nothing AndAlso value.Length > 0 Then
                Return Short.Parse(value)
            Else : Return defaultValue
            End If
        Catch ae As ArgumentNullException
            Return defaultValue
        Catch fe As FormatException
            Return defaultValue
        End Try
    End Function

#End Region

#Region " To String Types "

    ''' <summary>
    ''' Shadows hides the inherited Object.ToString name so these Shared overloads can exist. A null
    ''' value returns Nothing, not an empty string.
    ''' </summary>
    Public Shared Shadows Function ToString(ByVal value As Object) As String
        If Not value Is Nothing Then Return value.ToString
    End Function

    Public Shared Shadows Function ToString(ByVal value As Boolean) As String
        Return value.ToString
    End Function

    Public Shared Shadows Function ToString(ByVal value As Boolean, _
                                            ByVal [true] As String, _
                                            ByVal [false] As String) As String
        If value Then
            Return [true]
        Else
            Return [false]
        End If
    End Function

    Public Shared Shadows Function ToString(ByVal value As TriState, _
                                            ByVal [true] As String, _
                                            ByVal [false] As String, _
                                            ByVal [default] As String) As String
        If value = TriState.True Then
            Return [true]
        ElseIf value = TriState.False Then
            Return [false]
        Else
            Return [default]
        End If
    End Function

    Public Shared Shadows Function ToString(ByVal value As Double) As String
        If Double.IsNaN(value) Then Return String.Empty
        Return value.ToString
    End Function

    Public Shared Shadows Function ToString(ByVal value As Double, _
                                            ByVal format As String) As String
        If Double.IsNaN(value) Then Return String.Empty
        Return value.ToString(format)
    End Function

    ''' <summary>
    ''' Dates at or before DateTime.MinValue fall through and return Nothing, so an unset date shows
    ''' as no text.
    ''' </summary>
    Public Shared Shadows Function ToString(ByVal value As DateTime, _
                                            ByVal culture As Globalization.CultureInfo) As String
        If DateTime.Compare(value, DateTime.MinValue) > 0 Then
            Return value.ToString(culture)
        End If
    End Function

#End Region

#Region " To Date/Time Types "

    ''' <summary>
    ''' There is no error handling here: unparseable text throws FormatException from
    ''' DateTime.Parse. This overload uses the current culture.
    ''' </summary>
    Public Shared Function ToDateTime(ByVal value As String) As DateTime
        Return DateTime.Parse(value)
    End Function

    Public Shared Function ToDateTime(ByVal value As String, _
                                      ByVal culture As Globalization.CultureInfo) As DateTime
        Return DateTime.Parse(value, culture)
    End Function

#End Region

#Region "To List ..."

    ''' <summary>
    ''' Always returns a list, which is empty when either argument is Nothing. Each input string
    ''' yields exactly one element, whatever parse returns for it.
    ''' </summary>
    Public Shared Function ToList(Of T)(ByVal strings As IEnumerable(Of String), ByVal parse As StringParserDelegate(Of T)) As List(Of T)
        Dim ary As New List(Of T)
        If Not strings Is Nothing AndAlso Not parse Is Nothing Then
            For Each s In strings
                ary.Add(parse(s))
            Next s
        End If
        Return ary
    End Function

#End Region

#Region " To Arrays "

    ''' <summary>
    ''' Returns Nothing for a Nothing array. IsNumeric accepts text like "1.5" that Integer.Parse
    ''' rejects, so the Try catches those. Every rejected entry becomes 0: {"7","1.5","x"} gives
    ''' {7,0,0}, which cannot be told apart from a real "0".
    ''' </summary>
    Public Shared Function ToIntegerArray(ByVal stringValues() As String) As Integer()

        If stringValues IsNot Nothing Then

            Dim ary(stringValues.Length - 1) As Integer

            For i As Integer = 0 To stringValues.Length - 1
                Dim val As String = stringValues(i)
                If IsNumeric(val) Then
                    Try
                        ary(i) = Integer.Parse(val)
                    Catch ex As Exception
                        ary(i) = Nothing
                    End Try
                Else
                    ary(i) = Nothing
                End If
            Next i

            Return ary

        End If
    End Function

    ''' <summary>
    ''' The output has the same length as the input, with NaN marking entries that are not numeric
    ''' or fail to parse. The array itself must not be Nothing.
    ''' </summary>
    Public Shared Function ToDoubleArray(ByVal stringValues() As String) As Double()
        Dim ary(stringValues.Length - 1) As Double

        For i As Integer = 0 To stringValues.Length - 1
            Dim val As String = stringValues(i)
            If IsNumeric(val) Then
                Try
                    ary(i) = Double.Parse(val)
                Catch ex As Exception
                    ary(i) = Double.NaN
                End Try
            Else
                ary(i) = Double.NaN
            End If
        Next i

        Return ary
    End Function

    ''' <summary>
    ''' Entries that fail become 0 rather than a marker, as in ToIntegerArray. The array itself must
    ''' not be Nothing.
    ''' </summary>
    Public Shared Function ToDecimalArray(ByVal stringValues() As String) As Decimal()
        Dim ary(stringValues.Length - 1) As Decimal

        For i As Integer = 0 To stringValues.Length - 1
            Dim val As String = stringValues(i)
            If IsNumeric(val) Then
                Try
                    ary(i) = Decimal.Parse(val)
                Catch ex As Exception
                    ary(i) = Nothing
                End Try
            Else
                ary(i) = Nothing
            End If
        Next i

        Return ary
    End Function

    Public Shared Function ToStringArray(ByVal doubleValues() As Double) As String()
        Dim ary(doubleValues.Length - 1) As String

        For i As Integer = 0 To doubleValues.Length - 1
            If Not Double.IsNaN(doubleValues(i)) Then
                ary(i) = doubleValues(i).ToString
            Else
                ary(i) = Nothing
            End If
        Next i

        Return ary
    End Function

    Public Shared Function ToStringArray(ByVal decimalValues() As Decimal) As String()
        Dim ary(decimalValues.Length - 1) As String

        For i As Integer = 0 To decimalValues.Length - 1
            ary(i) = decimalValues(i).ToString
        Next i

        Return ary
    End Function

    Public Shared Function ToStringArray(ByVal integerValues() As Integer) As String()
        Dim ary(integerValues.Length - 1) As String

        For i As Integer = 0 To integerValues.Length - 1
            ary(i) = integerValues(i).ToString
        Next i

        Return ary
    End Function

    ''' <summary>
    ''' Without a converter, each non-null item's own ToString is used.
    ''' </summary>
    Public Shared Function ToStringArray(ByVal objectValues As IEnumerable) As String()
        Return ToStringArray(objectValues, Nothing)
    End Function

    ''' <summary>
    ''' Entries whose string is Nothing are dropped, whether the item is null or the converter maps
    ''' it to Nothing. The result can therefore be shorter than objectValues, and indexes need not
    ''' line up. A Nothing objectValues fails at the For Each.
    ''' </summary>
    Public Shared Function ToStringArray(ByVal objectValues As IEnumerable, ByVal toString As Strings.StringConversionDelegate) As String()
        Dim list As New List(Of String)

        For Each item As Object In objectValues
            Dim s As String = Nothing
            If Not toString Is Nothing Then
                s = toString(item)
            ElseIf Not item Is Nothing Then
                s = item.ToString
            End If

            If Not s Is Nothing Then list.Add(s)
        Next item

        Return list.ToArray
    End Function

#End Region

#Region " To TriState "

    Public Overloads Shared Function ToTriState(ByVal value As Boolean) As TriState
        If value Then
            Return TriState.True
        Else
            Return TriState.False
        End If
    End Function

    ''' <summary>
    ''' Enum.Parse accepts a member name or a numeric string and is case-sensitive in this overload.
    ''' Unknown names throw ArgumentException, and the Object result is converted implicitly.
    ''' </summary>
    Public Overloads Shared Function ToTriState(ByVal value As String) As TriState
        Return System.Enum.Parse(GetType(TriState), value)
    End Function

    ''' <summary>
    ''' Numbers are cast without a range check, so a value matching no TriState member passes
    ''' through unchanged; the Integer and Short overloads behave the same.
    ''' </summary>
    Public Overloads Shared Function ToTriState(ByVal value As Long) As TriState
        Return value
    End Function

    Public Overloads Shared Function ToTriState(ByVal value As Integer) As TriState
        Return value
    End Function

    Public Overloads Shared Function ToTriState(ByVal value As Short) As TriState
        Return value
    End Function

    ''' <summary>
    ''' Order matters. A TriState or Boolean is taken as is, and strings go to Enum.Parse before the
    ''' numeric test, so a string like "1" is parsed there. Other numerics such as 1.7 are read with
    ''' Val and rounded to 2. Nothing, or any other type, returns the enum's zero value.
    ''' </summary>
    Public Overloads Shared Function ToTriState(ByVal value As Object) As TriState
        If TypeOf value Is TriState Then
            Return value
        ElseIf TypeOf value Is Boolean Then
            Return ToTriState(CBool(value))
        ElseIf TypeOf value Is String Then
            Return ToTriState(CStr(value))
        ElseIf IsNumeric(value) Then
            Return ToTriState(CInt(Val(value)))
        End If
    End Function

    ''' <summary>
    ''' The default flag takes priority: (True, anything) gives Default. Only when it is False does
    ''' otherwise choose between True and False.
    ''' </summary>
    Public Overloads Shared Function ToTriState(ByVal [default] As Boolean, _
                                                ByVal otherwise As Boolean) As TriState
        If [default] Then
            Return TriState.Default
        ElseIf otherwise Then
            Return TriState.True
        Else
            Return TriState.False
        End If
    End Function

#End Region

#Region " To CheckState "

    Public Shared Shadows Function ToCheckState(ByVal value As Boolean) As CheckState
        Return Generics.IIf(Of CheckState)(value, CheckState.Checked, CheckState.Unchecked)
    End Function

    ''' <summary>
    ''' Default maps to Indeterminate. Of the rest only True gives Checked, so any other value,
    ''' named or not, gives Unchecked.
    ''' </summary>
    Public Shared Shadows Function ToCheckState(ByVal value As TriState) As CheckState
        If value = TriState.Default Then
            Return CheckState.Indeterminate
        Else
            Return Generics.IIf(Of CheckState)(value = TriState.True, CheckState.Checked, CheckState.Unchecked)
        End If
    End Function

#End Region

#Region " To Icon/Image "

    Public Overloads Shared Function ToImage(ByVal icon As Icon) As Image
        Return ToImage(icon, False)
    End Function

    ''' <summary>
    ''' The bitmap is built before the icon is released, so freeing cannot affect the returned
    ''' image. A Nothing icon returns Nothing, and free is then ignored.
    ''' </summary>
    Public Overloads Shared Function ToImage(ByVal icon As Icon, _
                                             ByVal free As Boolean) As Image

        If Not icon Is Nothing Then

            Dim bmp As Bitmap = Drawing.Icons.GetAlphaBitmap(icon)

            If free Then Drawing.Icons.Free(icon)
            Return bmp

        End If

    End Function

    Public Overloads Shared Function ToIcon(ByVal bitmap As Bitmap) As Icon
        Return ToIcon(bitmap, False)
    End Function

    ''' <summary>
    ''' GetHicon yields a new icon handle, which is passed on with free set to False. The bitmap may
    ''' be disposed afterwards because the icon is built from that handle.
    ''' </summary>
    Public Overloads Shared Function ToIcon(ByVal bitmap As Bitmap, _
                                            ByVal dispose As Boolean) As Icon

        If Not bitmap Is Nothing Then
            Dim ico As Icon = ToIcon(bitmap.GetHicon, False)
            If dispose Then bitmap.Dispose()
            Return ico
        End If
    End Function

    ''' <summary>
    ''' Icon.FromHandle does not take ownership of the handle, so when free is set a Clone is made
    ''' first. The clone stays valid after the original handle is released. A zero handle returns
    ''' Nothing.
    ''' </summary>
    Public Overloads Shared Function ToIcon(ByVal handle As IntPtr, _
                                            ByVal free As Boolean) As Icon
        If Not IntPtr.Zero.Equals(handle) Then
            Dim ico As Icon = Icon.FromHandle(handle)

            If free Then ico = CType(ico.Clone(), Icon)
            If free Then Drawing.Icons.Free(handle)
            Return ico
        End If
    End Function

#End Region

#Region " To String Values "

    ''' <summary>
    ''' Formats the 32-bit two's complement value as eight uppercase hex digits, split four and
    ''' four. For example, 255 gives "FF", padded to "000000FF", then "0000-00FF"; -1 gives
    ''' "FFFF-FFFF".
    ''' </summary>
    Public Shared Function ToHexQuartets(ByVal value As Integer) As String
        Dim s As String = value.ToString("x").ToUpper
        s = s.PadLeft(8, "0"c)
        s = s.Insert(4, "-")

        Return s
    End Function

    ''' <summary>
    ''' Joins each value's quartets with another hyphen, so (1, 2) gives "0000-0001-0000-0002". An
    ''' empty list returns Nothing.
    ''' </summary>
    Public Shared Function ToHexQuartets(ByVal ParamArray values() As Integer) As String
        Dim s As String = Nothing
        For Each i As Integer In values
            If Not s Is Nothing Then s &= "-"
            s &= ToHexQuartets(i)
        Next
        Return s
    End Function

    Public Shared Function ToYesNo(ByVal value As Boolean) As String
        Return ToYesNo(value, False)
    End Function

    Public Shared Function ToYesNo(ByVal value As Boolean, _
                                   ByVal [short] As Boolean) As String
        If [short] Then
            Return Strings.IIf(value, "y", "n")
        Else
            Return Strings.IIf(value, "yes", "no")
        End If
    End Function

    Public Shared Function ParseYesNo(ByVal text As String) As TriState
        Return ParseYesNo(text, TriState.Default)
    End Function

    ''' <summary>
    ''' The Boolean default becomes True or False as a TriState, so the parse result is never
    ''' Default and ToBoolean's own fallback is never used. Unrecognized text still throws.
    ''' </summary>
    Public Shared Function ParseYesNo(ByVal text As String, _
                                      ByVal [default] As Boolean) As Boolean
        Return ToBoolean(ParseYesNo(text, ToTriState([default])))
    End Function

    ''' <summary>
    ''' With Option Compare Text the comparisons ignore case, so "YES" and "N" match. Nothing
    ''' compares equal to String.Empty and also returns the default. Text such as " yes" or "maybe"
    ''' throws ArgumentException.
    ''' </summary>
    Public Shared Function ParseYesNo(ByVal text As String, _
                                      ByVal [default] As TriState) As TriState
        If text = "y" OrElse text = "yes" Then
            Return TriState.True
        ElseIf text = "n" OrElse text = "no" Then
            Return TriState.False
        ElseIf text = String.Empty Then
            Return [default]
        Else
            Throw New ArgumentException("text")
        End If
    End Function

    ''' <summary>
    ''' Accepts the same four words as ParseYesNo, ignoring case, but returns False for empty text
    ''' even though ParseYesNo accepts it.
    ''' </summary>
    Public Shared Function IsYesNo(ByVal text As String) As Boolean
        If text = "y" OrElse text = "yes" Then
            Return True
        ElseIf text = "n" OrElse text = "no" Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

    ''' <summary>
    ''' Shifting left 16 drops the high word, then the arithmetic right shift sign-extends the low
    ''' word back. For example, &amp;H1234FFFF becomes &amp;HFFFF0000, then -1.
    ''' </summary>
    Public Shared Function GetLoWord(ByVal word As Integer) As Short
        Return ((word << 16) >> 16)
    End Function

    ''' <summary>
    ''' The arithmetic shift keeps the sign, so &amp;HFFFF0001 gives -1 and &amp;H00020000 gives 2.
    ''' </summary>
    Public Shared Function GetHiWord(ByVal word As Integer) As Short
        Return word >> 16
    End Function

End Class
