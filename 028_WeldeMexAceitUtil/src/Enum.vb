' Converts enum values to text (raw name, separated words or acronym) and back, and does bit
' arithmetic on flag values as Integers. Parsing branches on HasFlagsAttribute: flag enums go
' through ParseFlags, which ORs comma-separated names, and other enums go through
' System.Enum.Parse after spaces are removed. IsDefined guards the text conversions, so non-enum
' or undefined inputs give an empty string. The flag helpers convert values with CInt, so they
' assume enums whose values fit in an Integer. Under Option Compare Text, the string = comparisons
' used to match descriptions and acronyms ignore case.
Option Compare Text

Imports WeldeMex.Aceit.Util.Strings
Imports System.Windows.Forms

Public Class [Enum]

#Region "Parsing"

    ''' <summary>
    ''' For a flags enum, ToString gives the comma-separated member names. Nothing, a non-enum or an
    ''' undefined value gives an empty string.
    ''' </summary>
    Public Shared Function GetEnumText(ByVal o As Object) As String
        If (IsDefined(o)) Then
            Return o.ToString()
        End If
        Return String.Empty
    End Function

    Public Shared Function GetEnumWords(ByVal o As Object) As String
        If (IsDefined(o)) Then
            ' Uses the same IsDefined guard as GetEnumText, then passes the name to the imported
            ' Strings word splitter.
            Return SeparateWordsByCapitalization(o.ToString, SpecialLowerCasedWords)
        End If
        Return String.Empty
    End Function

    Public Shared Function GetEnumAcronym(ByVal o As Object) As String
        If (IsDefined(o)) Then
            Return GetAcronym(o.ToString)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' A Nothing descriptionFunction falls back to GetEnumWords. Output order follows
    ''' System.Enum.GetValues, which sorts by underlying value, not by declaration order.
    ''' </summary>
    Public Shared Function GetEnumDescriptions(Of T)(ByVal descriptionFunction As StringConversionDelegate) As String()

        If (descriptionFunction Is Nothing) Then
            descriptionFunction = AddressOf GetEnumWords
        End If

        Dim list As List(Of String) = New List(Of String)
        For Each objectValue In System.Enum.GetValues(GetType(T))
            ' Converting the boxed Object to T without a cast relies on Option Strict Off.
            Dim value As T = objectValue
            list.Add(descriptionFunction(value))
        Next

        Return list.ToArray

    End Function

    ''' <summary>
    ''' Parses the specified <paramref name="value"/> into an enumeration value
    ''' and returns it.  Acts like <c>Enum.Parse</c>, but also removes spaces.
    ''' </summary>
    Public Shared Function ParseEnum(Of T)(ByVal value As Object) As T
        ' Removing spaces lets "Light Blue" match LightBlue, and ignoreCase is True. Text that
        ' matches no member throws instead of returning a default.
        Return CType(System.Enum.Parse(GetType(T), Replace(CType(value, String), " ", String.Empty), True), T)
    End Function

    Public Shared Function ParseEnum(Of T)(ByVal value As String, ByVal [default] As T) As T

        Dim enumerationType As Type = GetType(T)
        ' Nothing returns the default before any parsing is tried.
        If (value Is Nothing) Then Return [default]

        If (Not HasFlagsAttribute(enumerationType)) Then

            Dim result As T
            Try
                ' For non-flag enums, any parse failure is absorbed into the default.
                result = CType(System.Enum.Parse(enumerationType, Replace(value, " ", String.Empty), True), T)
            Catch ex As Exception
                result = [default]
            End Try
            Return result

        Else

            ' Flag enums skip the space removal and are matched case-sensitively. Unknown parts
            ' are dropped, so a wholly unrecognised string yields 0, not [default].
            Return CType(System.Enum.ToObject(enumerationType, ParseFlags(enumerationType, value)), T)

        End If

    End Function

    Public Shared Function ParseEnum(Of T)(ByVal value As String, ByVal descriptionFunction As StringConversionDelegate) As T

        If (descriptionFunction Is Nothing) Then
            descriptionFunction = AddressOf GetEnumWords
        End If

        ' Returns the first member in GetValues order whose description equals value, ignoring
        ' case. If none matches, the function ends without a Return, giving the enum's zero value.
        For Each objectValue In System.Enum.GetValues(GetType(T))
            Dim definedValue As T = objectValue
            If (descriptionFunction(definedValue) = value) Then Return definedValue
        Next

    End Function

    Public Shared Function ParseEnumArray(Of T)(ByVal ParamArray values As String()) As T()

        Dim enumerationType As Type = GetType(T)
        Dim list As List(Of T) = New List(Of T)

        ' A Nothing array gives an empty result.
        If (Not values Is Nothing) Then

            For Each value As String In values
                Try
                    ' Unknown or Nothing entries are skipped silently, so the result can be
                    ' shorter than the input. Spaces are not removed here.
                    list.Add(CType(System.Enum.Parse(enumerationType, value, True), T))
                Catch ex As Exception
                    Continue For
                End Try
            Next

        End If

        Return list.ToArray

    End Function

    Public Shared Function ParseEnumAcronym(Of T)(ByVal value As String) As T

        Dim enumerationType As Type = GetType(T)

        If (Not value Is Nothing) Then
            ' The Integer loop variable converts each member value. The first member whose acronym
            ' equals value, ignoring case, wins. No match, or a Nothing value, gives the enum's
            ' zero value.
            For Each intValue As Integer In System.Enum.GetValues(enumerationType)
                If (value = GetAcronym(System.Enum.ToObject(enumerationType, intValue).ToString)) Then Return CType(System.Enum.ToObject(enumerationType, intValue), T)
            Next
        End If

    End Function

    ''' <summary>
    ''' A flags enum counts as defined when any defined member shares a bit with the value, even if
    ''' some bits belong to no member.
    ''' </summary>
    Public Shared Function IsDefined(ByVal value As System.Enum) As Boolean
        Dim type = value.GetType
        If Not HasFlagsAttribute(type) Then
            Return System.Enum.IsDefined(type, value)
        Else
            Return HasDefinedFlags(value)
        End If
    End Function

    Public Shared Function IsDefined(ByVal o As Object) As Boolean
        ' Anything that is not an enum, including Nothing, ends the function without a Return, so
        ' the result is False.
        If (TypeOf o Is System.Enum) Then Return IsDefined(CType(o, System.Enum))
    End Function

#End Region


#Region "Equality, containment, etc"

    ''' <summary>
    ''' Compares by Integer value, so aliases with the same number match each other. A non-enum T or
    ''' an empty list gives False.
    ''' </summary>
    Public Shared Function Contains(Of T)(ByVal value As T, ByVal ParamArray from As T()) As Boolean
        If GetType(T).IsEnum Then
            For Each candidate In from
                If CInt(CObj(value)) = CInt(CObj(candidate)) Then
                    Return True
                End If
            Next
        End If
    End Function

#End Region

#Region "Flags"

    Public Shared Function HasDefinedFlags(ByVal value As System.Enum) As Boolean
        Return HasDefinedFlags(value.GetType, value)
    End Function

    Public Shared Function HasDefinedFlags(ByVal enumType As Type, ByVal value As Object) As Boolean

        If (value Is Nothing) Then Throw New ArgumentNullException("value")
        If (enumType Is Nothing) Then Throw New ArgumentNullException("enumType")
        If (Not enumType.IsEnum) Then Throw New ArgumentException("Type must be enumeration")
        If (Not enumType.IsInstanceOfType(value)) Then Throw New ArgumentException("value must be instance of enumeration")

        ' Zero shares no bits with anything, so it only counts as defined if the enum names a zero
        ' member.
        If (CInt(value) = 0) Then Return System.Enum.IsDefined(enumType, value)

        For Each enumValue In System.Enum.GetValues(enumType)
            ' The And result becomes True when it is nonzero. Example: Read=1, Write=2 and value 6
            ' gives True because of bit 2, although bit 4 is undefined. If no member shares a bit,
            ' the function ends with False.
            If (CInt(enumValue) And CInt(value)) Then Return True
        Next

    End Function

    ''' <summary>
    ''' Returns every defined member that shares at least one bit with value, composite members
    ''' included, while a zero member never matches. Example: Read=1, Write=2, ReadWrite=3 with
    ''' value 1 gives {Read, ReadWrite}.
    ''' </summary>
    Public Shared Function GetDefinedFlags(Of T)(ByVal value As T) As T()

        Dim list As List(Of T) = New List(Of T)
        Dim enumType As Type = GetType(T)

        If (Not enumType.IsEnum) Then Throw New ArgumentException("Type must be enumeration")

        If (Not value Is Nothing) Then

            Dim intValue As Integer = CInt(CObj(value))
            Dim intDefinedValue As Integer

            For Each objectValue In System.Enum.GetValues(enumType)
                intDefinedValue = CInt(objectValue)
                If (intDefinedValue And intValue) Then
                    list.Add(CType(System.Enum.ToObject(enumType, intDefinedValue), T))
                End If
            Next

        End If

        Return list.ToArray

    End Function

    Public Shared Function ParseFlags(Of T)(ByVal value As String) As T
        Return CType(CObj(ParseFlags(GetType(T), value)), T)
    End Function

    Public Shared Function ParseFlags(Of T)(ByVal value As String, ByVal ignoreCase As Boolean) As T
        Return CType(CObj(ParseFlags(GetType(T), value, ignoreCase)), T)
    End Function

    Public Shared Function ParseFlags(ByVal enumType As Type, ByVal value As String) As Integer
        Return ParseFlags(enumType, value, False)
    End Function

    Public Shared Function ParseFlags(ByVal enumType As Type, ByVal value As String, ByVal ignoreCase As Boolean) As Integer

        If (enumType Is Nothing) Then Throw New ArgumentNullException("enumType")
        If (Not enumType.IsEnum) Then Throw New ArgumentException("Type must be enumeration")


        Dim result As Integer = 0

        If (Not value Is Nothing) Then

            ' Each comma-separated part is parsed alone and ORed in, so "Read,Write" gives 1 Or 2
            ' = 3. Unparsable parts are skipped, and a Nothing value gives 0.
            For Each subValue In value.Split(","c)

                Try
                    result = result Or CInt(System.Enum.Parse(enumType, subValue, ignoreCase))
                Catch ex As Exception
                    Continue For
                End Try

            Next

        End If

        Return result

    End Function

    Public Shared Function HasFlagsAttribute(ByVal enumType As Type) As Boolean
        ' Passing True also finds the attribute through inheritance.
        Dim attributes() As Object = enumType.GetCustomAttributes(GetType(FlagsAttribute), True)
        ' No attribute found ends the function with False.
        If ((Not attributes Is Nothing) AndAlso (attributes.Length > 0)) Then Return True
    End Function

    Public Shared Function GetMaxValue(ByVal enumType As Type) As Integer
        If (enumType Is Nothing) Then Throw New ArgumentNullException("enumType")
        If (Not enumType.IsEnum) Then Throw New ArgumentException("Type must be enumeration")

        Dim sortedValues As System.Array = System.Enum.GetValues(enumType)
        ' Sorting orders the members numerically, so the upper-bound element is the largest value.
        System.Array.Sort(sortedValues)
        Return CInt(sortedValues.GetValue(sortedValues.GetUpperBound(0)))
    End Function

    ''' <summary>
    ''' Sets or clears <paramref name="flag"/> in <paramref name="value"/> according to 
    ''' <paramref name="state"/>.  Returns the resulting set of flags.
    ''' </summary>
    Public Shared Function SetFlagState(Of T)(ByVal value As T, ByVal flag As T, ByVal state As TriState) As T
        ' TriState.True (-1) and TriState.False (0) become True and False; TriState.Default
        ' returns value unchanged.
        If (state <> TriState.Default) Then Return SetFlagState(Of T)(value, flag, Convert.ToBoolean(state))
        Return value
    End Function

    ''' <summary>
    ''' Sets or clears <paramref name="flag"/> in <paramref name="value"/> according to 
    ''' <paramref name="state"/>.  Returns the resulting set of flags.
    ''' </summary>
    Public Shared Function SetFlagState(Of T)(ByVal value As T, ByVal flag As T, ByVal state As CheckState) As T
        ' CheckState.Checked (1) becomes True and Unchecked (0) becomes False; Indeterminate
        ' returns value unchanged.
        If (state <> CheckState.Indeterminate) Then Return SetFlagState(Of T)(value, flag, Convert.ToBoolean(state))
        Return value
    End Function

    ''' <summary>
    ''' Sets or clears <paramref name="flag"/> in <paramref name="value"/> according to 
    ''' <paramref name="state"/>.  Returns the resulting set of flags.
    ''' </summary>
    Public Shared Function SetFlagState(Of T)(ByVal value As T, ByVal flag As T, ByVal state As Boolean) As T
        Dim type As Type = GetType(T)
        If (Not type.IsEnum) Then Throw New ArgumentException("Type must be enumeration")

        If (Not value Is Nothing) Then
            Dim intValue As Integer = CInt(CObj(value))
            Dim intFlag As Integer = CInt(CObj(flag))

            ' A flag is cleared only if some of its bits are set, and set only if none are.
            ' Example: value 5, flag 4, state False gives 1. When setting a multi-bit flag that is
            ' already partly present, value is returned as is.
            If ((Not state) AndAlso (intValue And intFlag)) Then
                Return CType(CObj(intValue And Not intFlag), T)
            ElseIf (state AndAlso ((intValue And intFlag) = 0)) Then
                Return CType(CObj(intValue Or intFlag), T)
            Else
                Return value
            End If

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Indicates if <paramref name="flag"/> is set in <paramref name="value"/>.
    ''' </summary>
    Public Shared Function IsFlagSet(ByVal value As Integer, ByVal flag As Integer) As Boolean
        Return ((value And flag) <> 0)
    End Function

    ''' <summary>
    ''' Indicates if all <paramref name="flags"/> are set in <paramref name="value"/>.
    ''' </summary>
    Public Shared Function AreAllFlagsSet(ByVal value As Integer, ByVal ParamArray flags As Integer()) As Boolean
        For Each flag As Integer In flags
            ' Stops at the first flag that has no bit in value, so a flag of 0 gives False. An
            ' empty list gives True.
            If ((value And flag) = 0) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Indicates if any <paramref name="flags"/> are set in <paramref name="value"/>.
    ''' </summary>
    Public Shared Function AreAnyFlagsSet(ByVal value As Integer, ByVal ParamArray flags As Integer()) As Boolean
        For Each flag As Integer In flags
            ' An empty list, or no flag sharing a bit, ends the function with False.
            If ((value And flag) <> 0) Then Return True
        Next
    End Function

    ''' <summary>
    ''' Indicates if the specified <paramref name="value"/> is a subset of the specified 
    ''' <paramref name="superset"/>.  Bascially checks to see if all the bits in <paramref name="value"/>
    ''' are also set in <paramref name="superset"/>.
    ''' </summary>
    Public Shared Function IsSubset(ByVal superset As Integer, ByVal value As Integer) As Boolean
        ' Example: superset 7 with value 5 gives 5 = 5, so True. With value 8 it gives 0, so
        ' False. A value of 0 is always a subset.
        If ((superset And value) = value) Then Return True
    End Function

    Public Shared Function GetValues(Of T)() As T()
        ' The cast works because GetValues returns an array typed as the enum itself.
        Return CType(System.Enum.GetValues(GetType(T)), T())
    End Function

#End Region

End Class
