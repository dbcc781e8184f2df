' Reads typed settings out of a string-only NameValueCollection and writes them back as strings,
' keyed by any type K through its ToString. Each Item overload fetches the string with Get and
' returns the caller's default when nothing usable is stored. Otherwise it parses the string, and
' the numeric overloads also pass the result through Math.LimitRange with the given bounds. Each
' Set overload turns the value into a string and stores it with the base Set, which replaces every
' earlier value for that key; with optional True the write can be skipped. Copy merges another
' NameValueCollection in, either overwriting or only adding keys that are not present yet.
Option Compare Text

Imports System.Collections.Specialized
Imports System.Globalization
Imports System.ComponentModel

Namespace Collections
	''' <summary>
	''' This special kind of collection help to get value from specific type.
    ''' This collection only store the string value.
	''' </summary>
	''' <typeparam name="K">KeyType</typeparam>
    Public Class KeyedValueCollection(Of K)
        Inherits System.Collections.Specialized.NameValueCollection


#Region " Create "


        Public Sub New()
            MyBase.New()
        End Sub


        Public Sub New(ByVal collection As System.Collections.Specialized.NameValueCollection)
            MyBase.new(collection)
        End Sub


#End Region


#Region " Default value Getter "


        ''' <summary>
        ''' Every overload calls key.ToString(), so key must not be Nothing; a key stored several
        ''' times through Add comes back from Get as its values joined with commas.
        ''' </summary>
        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As String) As String
            Get

                Dim v As String = Me.Get(key.ToString())

                ' Only a missing key gives the default; an empty stored string is returned as it
                ' is.
                If Not v Is Nothing Then
                    Return v
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Integer, Optional ByVal minValue As Integer = Integer.MinValue, Optional ByVal maxValue As Integer = Integer.MaxValue) As Integer
            Get

                Dim v As String = Me.Get(key.ToString())

                ' Under VB string comparison Nothing equals String.Empty, so a missing key and an
                ' empty value both return default; other text goes to Int32.Parse, which throws on
                ' non-numeric input, and then through Math.LimitRange with minValue and maxValue.
                If v <> String.Empty Then
                    Return Math.LimitRange(Int32.Parse(v), minValue, maxValue)
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Short, Optional ByVal minValue As Short = Short.MinValue, Optional ByVal maxValue As Short = Short.MaxValue) As Short
            Get

                Dim v As String = Me.Get(key.ToString())

                ' Unlike the Integer overload, only Nothing selects the default here, so an empty
                ' stored string still reaches Int16.Parse; the Long, Single and Decimal overloads
                ' follow the same rule.
                If Not v Is Nothing Then
                    Return Math.LimitRange(Int16.Parse(v), minValue, maxValue)
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Long, Optional ByVal minValue As Long = Long.MinValue, Optional ByVal maxValue As Long = Long.MaxValue) As Long
            Get

                Dim v As String = Me.Get(key.ToString())

                If Not v Is Nothing Then
                    Return Math.LimitRange(Int64.Parse(v), minValue, maxValue)
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Double, Optional ByVal minValue As Double = Double.NegativeInfinity, Optional ByVal maxValue As Double = Double.PositiveInfinity) As Double
            Get

                Dim v As String = Me.Get(key.ToString())

                ' String.IsNullOrEmpty treats a missing key and an empty value alike, and both
                ' return default.
                If Not String.IsNullOrEmpty(v) Then
                    Return Math.LimitRange(Double.Parse(v), minValue, maxValue)
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Single, Optional ByVal minValue As Single = Single.NegativeInfinity, Optional ByVal maxValue As Single = Single.PositiveInfinity) As Single
            Get

                Dim v As String = Me.Get(key.ToString())

                If Not v Is Nothing Then
                    Return Math.LimitRange(Single.Parse(v), minValue, maxValue)
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Decimal, Optional ByVal minValue As Decimal = Decimal.MinValue, Optional ByVal maxValue As Decimal = Decimal.MaxValue) As Decimal
            Get

                Dim v As String = Me.Get(key.ToString())

                If Not v Is Nothing Then
                    Return Math.LimitRange(Decimal.Parse(v), minValue, maxValue)
                Else
                    Return [default]
                End If

            End Get
        End Property

        'return the value if the key is present, or return a default value  if it is not.....
        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Boolean) As Boolean
            Get
                Dim str As String = Me.Get(key.ToString())

                ' As in the Integer overload, Nothing and an empty string both compare equal to
                ' String.Empty and give default; any other text must read True or False, in any
                ' letter case, for Boolean.Parse.
                If str <> String.Empty Then
                    Return Boolean.Parse(str)
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Date) As Date
            Get

                Dim v As String = Me.Get(key.ToString())

                ' Date.Parse here reads with the current culture, the same culture the Date Set
                ' overload without a culture argument passes on.
                If v IsNot Nothing Then
                    Return Date.Parse(v)
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Date, ByVal culture As CultureInfo) As Date
            Get

                Dim v As String = Me.Get(key.ToString())

                ' The culture decides how Date.Parse reads the order of day, month and year, so
                ' pass the one used when the value was stored.
                If v IsNot Nothing Then
                    Return Date.Parse(v, culture)
                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As TriState, ByVal acceptThirdState As Boolean) As TriState
            Get

                Dim v As String = Me.Get(key.ToString())

                If v IsNot Nothing Then

                    Dim value As TriState = Convert.ToTriState(v)

                    ' The stored text is converted with Convert.ToTriState; a TriState.Default
                    ' result is returned only when acceptThirdState is True, otherwise the
                    ' caller's default replaces it.
                    If acceptThirdState OrElse (value <> TriState.Default) Then
                        Return value
                    Else
                        Return [default]
                    End If

                Else
                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As Integer, ByVal enumType As Type) As Integer
            Get

                ' enumType is checked before the lookup, so a Nothing or non-enum type throws even
                ' when the key is missing.
                If (enumType Is Nothing) Then Throw New ArgumentNullException("enumType")
                If (enumType.IsEnum = False) Then Throw New ArgumentException("Type must be enumeration")

                Dim v As String = Me.Get(key.ToString())
                Dim value As Integer

                If v IsNot Nothing Then

                    ' Types for which [Enum].HasFlagsAttribute holds go through [Enum].ParseFlags;
                    ' others go through System.Enum.Parse ignoring case, which throws when the
                    ' text names no member, and the result is converted with CInt.
                    If ([Enum].HasFlagsAttribute(enumType) = False) Then
                        value = CInt(System.Enum.Parse(enumType, v, True))
                    Else
                        value = [Enum].ParseFlags(enumType, v)
                    End If

                    Return value

                Else ' v is nothing

                    Return [default]
                End If

            End Get
        End Property


        Default Public Overloads Overridable ReadOnly Property Item(ByVal key As K, ByVal [default] As System.Enum, ByVal ignoreCase As Boolean) As System.Enum
            Get

                ' The runtime type of [default] chooses the enum to parse into, so [default] must
                ' not be Nothing.
                Dim enumType As Type = [default].GetType()
                Dim v As String = Me.Get(key.ToString())
                Dim value As System.Enum

                If v IsNot Nothing Then

                    If ([Enum].HasFlagsAttribute(enumType) = False) Then

                        ' A parse failure for a non-flags enum falls back to [default]; the flags
                        ' branch below returns the ParseFlags result through Enum.ToObject with no
                        ' such fallback.
                        Try : value = System.Enum.Parse(enumType, v, ignoreCase)
                        Catch ex As Exception : value = [default]
                        End Try

                    Else
                        Return DirectCast(System.Enum.ToObject(enumType, [Enum].ParseFlags(enumType, v)), System.Enum)
                    End If

                    Return value

                Else ' v is nothing

                    Return [default]
                End If

            End Get
        End Property


#End Region


#Region "Set Method"


        ''' <summary>
        ''' With optional True, a Nothing or empty value is not stored, and any earlier value for
        ''' the key stays in place.
        ''' </summary>
        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As String, Optional ByVal [optional] As Boolean = False)
            If ([optional] = False) OrElse (value <> String.Empty) Then MyBase.Set(key.ToString(), value)
        End Sub

        ''' <summary>
        ''' With optional False the value always goes through Math.LimitRange before it is stored;
        ''' with optional True an out-of-range value is skipped entirely, e.g. Set(k, 15, True, 0,
        ''' 10) writes nothing while Set(k, 15, False, 0, 10) writes the LimitRange result. The
        ''' Short, Long, Double, Single and Decimal overloads work the same way.
        ''' </summary>
        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Integer, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Integer = Integer.MinValue, Optional ByVal maxValue As Integer = Integer.MaxValue)
            If ([optional] = False) OrElse ((minValue <= value) AndAlso (value <= maxValue)) Then MyBase.Set(key.ToString(), Convert.ToString(Math.LimitRange(value, minValue, maxValue)))
        End Sub


        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Short, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Short = Short.MinValue, Optional ByVal maxValue As Short = Short.MaxValue)
            If ([optional] = False) OrElse ((minValue <= value) AndAlso (value <= maxValue)) Then MyBase.Set(key.ToString(), Convert.ToString(Math.LimitRange(value, minValue, maxValue)))
        End Sub

        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Long, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Long = Long.MinValue, Optional ByVal maxValue As Long = Long.MaxValue)
            If ([optional] = False) OrElse ((minValue <= value) AndAlso (value <= maxValue)) Then MyBase.Set(key.ToString(), Convert.ToString(Math.LimitRange(value, minValue, maxValue)))
        End Sub

        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Double, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Double = Double.NegativeInfinity, Optional ByVal maxValue As Double = Double.PositiveInfinity)
            If ([optional] = False) OrElse ((minValue <= value) AndAlso (value <= maxValue)) Then MyBase.Set(key.ToString(), Convert.ToString(Math.LimitRange(value, minValue, maxValue)))
        End Sub

        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Single, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Single = Single.NegativeInfinity, Optional ByVal maxValue As Single = Single.PositiveInfinity)
            If ([optional] = False) OrElse ((minValue <= value) AndAlso (value <= maxValue)) Then MyBase.Set(key.ToString(), Convert.ToString(Math.LimitRange(value, minValue, maxValue)))
        End Sub

        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Decimal, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Decimal = Decimal.MinValue, Optional ByVal maxValue As Decimal = Decimal.MaxValue)
            If ([optional] = False) OrElse ((minValue <= value) AndAlso (value <= maxValue)) Then MyBase.Set(key.ToString(), Convert.ToString(Math.LimitRange(value, minValue, maxValue)))
        End Sub

        ''' <summary>
        ''' With optional True a value equal to [default] is not written, e.g. Set(k, False, True)
        ''' leaves the key untouched because [default] is False.
        ''' </summary>
        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Boolean, Optional ByVal [optional] As Boolean = False, Optional ByVal [default] As Boolean = False)
            If ([optional] = False) OrElse (value <> [default]) Then MyBase.Set(key.ToString(), Convert.ToString(value))
        End Sub


        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Date, Optional ByVal [optional] As Boolean = False)
            ' Delegates with CultureInfo.CurrentCulture and optional False, so this overload
            ' writes the value on every call.
            Me.Set(key, value, CultureInfo.CurrentCulture, False)
        End Sub


        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As Date, ByVal culture As CultureInfo, Optional ByVal [optional] As Boolean = False)
            If ([optional] = False) OrElse (value >= Date.MinValue) Then MyBase.Set(key.ToString(), Convert.ToString(value, culture))
        End Sub


        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As TriState, Optional ByVal [optional] As Boolean = False, Optional ByVal [default] As TriState = TriState.Default)
            ' With optional True the value is written only when it differs from [default] and
            ' [Enum].IsDefined accepts it.
            If ([optional] = False) OrElse ((value <> [default]) AndAlso [Enum].IsDefined(value)) Then MyBase.Set(key.ToString(), Convert.ToString(value))
        End Sub


        Public Overloads Overridable Sub [Set](ByVal key As K, ByVal value As System.Enum, Optional ByVal [optional] As Boolean = False)
            ' value.ToString() stores the enum's text form, which the System.Enum Item overload
            ' reads back with Enum.Parse.
            If ([optional] = False) OrElse [Enum].IsDefined(value) Then MyBase.Set(key.ToString(), value.ToString())
        End Sub


        ''' <summary>
        ''' Does nothing when attributes is Nothing.
        ''' </summary>
        Public Sub Copy(ByVal attributes As System.Collections.Specialized.NameValueCollection, ByVal overwrite As Boolean)
            If Not attributes Is Nothing Then
                With attributes
                    Dim i As Integer
                    If overwrite Then
                        For i = 0 To .Keys.Count - 1
                            ' The base indexer setter replaces whatever the key held, so with
                            ' overwrite True the incoming values win; .Item(i) carries all of the
                            ' source key's values joined with commas.
                            MyBase.Item(.Keys.Item(i)) = .Item(i)
                        Next
                    Else
                        ' AllKeys is taken once before the loop, so only keys present at the start
                        ' can block an incoming entry.
                        Dim existingKeys As String() = MyBase.AllKeys
                        Dim key As String
                        Dim index As Integer
                        For i = 0 To .Keys.Count - 1
                            key = .Keys.Item(i)
                            ' Array.IndexOf compares with String.Equals, which Option Compare Text
                            ' does not affect, and MyBase.Add below appends a new entry.
                            index = System.Array.IndexOf(existingKeys, key)
                            If index < 0 Then MyBase.Add(key, .Item(i))
                        Next
                    End If
                End With
            End If
        End Sub


#End Region


    End Class

End Namespace
