Option Compare Text

Imports System.Xml
Imports WeldeMex.Aceit.Util.Collections

Namespace Xml
    ''' <summary>
    ''' Name/value store for XML attributes. It is filled from a reader or an element and read back
    ''' as typed values with defaults and bounds. Values are stored in XmlConvert's
    ''' culture-independent text forms, and the collection can be emitted onto a writer or an
    ''' element.
    ''' </summary>
    Public Class AttributesCollection
        Inherits NameValueCollection

        '--------------------------------------------------------------------------------
        ' constructor
        Public Sub New()
        End Sub

        Public Sub New(ByVal collection As System.Collections.Specialized.NameValueCollection)
            MyBase.New(collection)
        End Sub

        ''' <summary>
        ''' Copies each attribute of the element the reader is on, by index. MoveToElement then
        ''' returns the reader from the last attribute to the element itself, so the caller's next
        ''' Read or ReadOuterXml continues from the element. A null reader, or one without
        ''' attributes, leaves the collection empty.
        ''' </summary>
        Public Sub New(ByVal xmlReader As XmlReader)
            If xmlReader IsNot Nothing AndAlso xmlReader.HasAttributes Then
                For i As Integer = 0 To xmlReader.AttributeCount - 1
                    xmlReader.MoveToAttribute(i)
                    MyBase.Add(xmlReader.Name, xmlReader.Value)
                Next

                xmlReader.MoveToElement()
            End If
        End Sub

        ''' <summary>
        ''' Copies each attribute's qualified name, prefix included, together with its value. A null
        ''' element gives an empty collection.
        ''' </summary>
        Public Sub New(ByVal xmlElement As XmlElement)
            If xmlElement IsNot Nothing AndAlso xmlElement.HasAttributes Then
                For Each xmlAttribute As XmlAttribute In xmlElement.Attributes
                    MyBase.Add(xmlAttribute.Name, xmlAttribute.Value)
                Next
            End If
        End Sub

        '--------------------------------------------------------------------------------
        ' public methods and membervariables
        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As String) As String
            Get
                ' The default applies only when Get yields Nothing. Any present text, even an
                ' empty string, is returned as is.
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    Return value
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As Integer, Optional ByVal minValue As Integer = Integer.MinValue, Optional ByVal maxValue As Integer = Integer.MaxValue) As Integer
            Get
                ' A present value is parsed with XmlConvert. Text that is not an invariant integer
                ' throws FormatException, and a number outside Int32 throws OverflowException;
                ' neither falls back to the default. The parsed number then goes through
                ' Math.LimitRange with the bounds, while the default itself is returned without
                ' bounds.
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    Return Math.LimitRange(XmlConvert.ToInt32(value), minValue, maxValue)
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As Short, Optional ByVal minValue As Short = Short.MinValue, Optional ByVal maxValue As Short = Short.MaxValue) As Short
            Get
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    Return Math.LimitRange(XmlConvert.ToInt16(value), minValue, maxValue)
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As Long, Optional ByVal minValue As Long = Long.MinValue, Optional ByVal maxValue As Long = Long.MaxValue) As Long
            Get
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    Return Math.LimitRange(XmlConvert.ToInt64(value), minValue, maxValue)
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As Double, Optional ByVal minValue As Double = Double.NegativeInfinity, Optional ByVal maxValue As Double = Double.PositiveInfinity) As Double
            Get
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    ' XmlConvert also accepts INF, -INF and NaN here, and the default bounds are
                    ' the two infinities.
                    Return Math.LimitRange(XmlConvert.ToDouble(value), minValue, maxValue)
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As Single, Optional ByVal minValue As Single = Single.NegativeInfinity, Optional ByVal maxValue As Single = Single.PositiveInfinity) As Single
            Get
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    Return Math.LimitRange(XmlConvert.ToSingle(value), minValue, maxValue)
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As Decimal, Optional ByVal minValue As Decimal = Decimal.MinValue, Optional ByVal maxValue As Decimal = Decimal.MaxValue) As Decimal
            Get
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    Return Math.LimitRange(XmlConvert.ToDecimal(value), minValue, maxValue)
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As Boolean) As Boolean
            Get
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    ' XmlConvert accepts only true, false, 1 and 0, with surrounding whitespace
                    ' allowed. Anything else throws instead of yielding the default.
                    Return XmlConvert.ToBoolean(value)
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Item(ByVal name As String, ByVal [default] As Date) As Date
            Get
                Dim value As String = Me.Get(name)
                If value IsNot Nothing Then
                    ' Local mode converts a stored value that carries a UTC or offset designator
                    ' into local time, matching how Set writes dates.
                    Return XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.Local)
                Else
                    Return [default]
                End If
            End Get
        End Property

        Public Overrides Sub [Set](ByVal name As String, ByVal value As String, Optional ByVal [optional] As Boolean = False)
            ' When optional, an empty value is not stored at all, leaving any earlier value under
            ' the name. VB string comparison treats Nothing as empty, so a null value is skipped
            ' too. Without optional, the value is set as given.
            If Not [optional] OrElse value <> String.Empty Then
                MyBase.Set(name, value)
            End If
        End Sub

        Public Overrides Sub [Set](ByVal name As String, ByVal value As Integer, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Integer = Integer.MinValue, Optional ByVal maxValue As Integer = Integer.MaxValue)
            ' With optional, an out-of-range value is skipped and any previous entry is kept. For
            ' example, Set(n, 15, True, 0, 10) stores nothing, while Set(n, 15, False, 0, 10)
            ' stores the result of Math.LimitRange(15, 0, 10). The text is XmlConvert's
            ' culture-independent form, which the Item getters parse back.
            If Not [optional] OrElse (minValue <= value AndAlso value <= maxValue) Then
                MyBase.Set(name, XmlConvert.ToString(Math.LimitRange(value, minValue, maxValue)))
            End If
        End Sub

        Public Overrides Sub [Set](ByVal name As String, ByVal value As Short, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Short = Short.MinValue, Optional ByVal maxValue As Short = Short.MaxValue)
            If Not [optional] OrElse (minValue <= value AndAlso value <= maxValue) Then
                MyBase.Set(name, XmlConvert.ToString(Math.LimitRange(value, minValue, maxValue)))
            End If
        End Sub

        Public Overrides Sub [Set](ByVal name As String, ByVal value As Long, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Long = Long.MinValue, Optional ByVal maxValue As Long = Long.MaxValue)
            If Not [optional] OrElse (minValue <= value AndAlso value <= maxValue) Then
                MyBase.Set(name, XmlConvert.ToString(Math.LimitRange(value, minValue, maxValue)))
            End If
        End Sub

        Public Overrides Sub [Set](ByVal name As String, ByVal value As Double, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Double = Double.NegativeInfinity, Optional ByVal maxValue As Double = Double.PositiveInfinity)
            ' NaN fails both comparisons, so an optional NaN is never stored. A non-optional NaN
            ' is passed to Math.LimitRange and written.
            If Not [optional] OrElse (minValue <= value AndAlso value <= maxValue) Then
                MyBase.Set(name, XmlConvert.ToString(Math.LimitRange(value, minValue, maxValue)))
            End If
        End Sub

        Public Overrides Sub [Set](ByVal name As String, ByVal value As Single, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Single = Single.NegativeInfinity, Optional ByVal maxValue As Single = Single.PositiveInfinity)
            If Not [optional] OrElse (minValue <= value AndAlso value <= maxValue) Then
                MyBase.Set(name, XmlConvert.ToString(Math.LimitRange(value, minValue, maxValue)))
            End If
        End Sub

        Public Overrides Sub [Set](ByVal name As String, ByVal value As Decimal, Optional ByVal [optional] As Boolean = False, Optional ByVal minValue As Decimal = Decimal.MinValue, Optional ByVal maxValue As Decimal = Decimal.MaxValue)
            If Not [optional] OrElse (minValue <= value AndAlso value <= maxValue) Then
                MyBase.Set(name, XmlConvert.ToString(Math.LimitRange(value, minValue, maxValue)))
            End If
        End Sub

        Public Overrides Sub [Set](ByVal name As String, ByVal value As Boolean, Optional ByVal [optional] As Boolean = False, Optional ByVal [default] As Boolean = False)
            ' With optional, a value equal to the given default is skipped: Set(n, False, True)
            ' writes nothing, while Set(n, True, True) writes true.
            If Not [optional] OrElse value <> [default] Then
                MyBase.Set(name, XmlConvert.ToString(value))
            End If
        End Sub

        Public Overrides Sub [Set](ByVal name As String, ByVal value As Date, Optional ByVal [optional] As Boolean = False)
            ' With optional, Date.MinValue is skipped; reading the name back then yields whatever
            ' default the caller passes to Item.
            If Not [optional] OrElse value > Date.MinValue Then
                ' Local rather than Unspecified to ensure time zone translation
                MyBase.Set(name, XmlConvert.ToString(value, XmlDateTimeSerializationMode.Local))
            End If
        End Sub

        Public Sub Write(ByVal xmlWriter As XmlWriter)
            ' Attributes can only be written while the writer's state is Element, that is, after
            ' WriteStartElement and before any content. In any other state, or with a null writer,
            ' nothing is written and no error is raised.
            If xmlWriter IsNot Nothing AndAlso xmlWriter.WriteState = WriteState.Element Then
                For Each name As String In Me.Keys
                    xmlWriter.WriteAttributeString(name, Me(name))
                Next
            End If
        End Sub

        Public Sub Write(ByVal xmlElement As XmlElement)
            If xmlElement IsNot Nothing Then
                For Each name As String In Me.Keys
                    ' SetAttribute replaces an attribute of the same name already on the element.
                    ' Existing attributes that are not in the collection are kept.
                    xmlElement.SetAttribute(name, Me(name))
                Next
            End If
        End Sub
    End Class
End Namespace
