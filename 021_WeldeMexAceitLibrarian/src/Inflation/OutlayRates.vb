' Holds a list of yearly factors for one year and lets other code read, edit, enumerate and
' persist it. Factors live in a plain Double array that is regrown or shrunk by ReDim on each Add
' or RemoveAt. Any change to the factors sets a flag and calls OnModified. Changes to Year go
' through a properties tracker instead, and IsModified combines both sources. GetAttributes and
' the attributes constructor turn the year and factors to and from a space-separated string, and
' OutlayRatesCollection groups several years with a lookup by year.
Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Collections

Namespace Inflation

    ''' <summary>
    ''' Set of yearly factors for a given fiscal year
    ''' </summary>
    <ComVisible(True)> _
    <Guid("53A79212-86F2-4592-B675-6D2F29F3C4A7")> _
    Public Class OutlayRates
        Inherits ModifiedObjectBase
        Implements IOutlayRates, System.Collections.ICollection

        ' Variables
        Private mYear As Short
        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so Count, the indexer and the enumerator
        ''' work before any factor is added.
        ''' </summary>
        Private mValues() As Double = {}

        ' Variables
        Private mPropertiesTracker As New PropertiesTracker(Me, AddressOf OnModified)
        ''' <summary>
        ''' Set by every factor edit; together with the tracker's own state this decides IsModified.
        ''' </summary>
        Private mAreYearlyValuesChanged As Boolean

        Public Sub New(ByVal year As Short)
            mYear = year
        End Sub

        Public Sub New(ByVal year As Short, ByVal ParamArray factors() As Double)
            mYear = year
            mValues = factors
        End Sub

        Public Sub New(ByVal attributes As AttributesCollection)
            mYear = attributes("year", 0S, Short.MinValue, Short.MaxValue)
            ' The string is split on single spaces, the same separator GetAttributes joins with,
            ' so a saved object reads back as the same factors.
            Dim values As String = attributes!values
            If Not values Is Nothing Then mValues = Convert.ToDoubleArray(values.Split(" "c))
        End Sub

        Public Property Year() As Short Implements Inflation.IOutlayRates.Year
            Get
                Return mYear
            End Get
            Set(ByVal value As Short)
                ' Year changes go through the tracker, which was built with OnModified as its
                ' callback, instead of setting the field directly.
                mPropertiesTracker.SetValue(mYear, value)
            End Set
        End Property

        Public ReadOnly Property Count() As Integer Implements Inflation.IOutlayRates.Count, ICollection.Count
            Get
                Return mValues.Length
            End Get
        End Property

        Public Property Value(ByVal index As Integer) As Double
            Get
                If index < 0 OrElse mValues.Length <= index Then _
                    Throw New ArgumentOutOfRangeException("index")
                Return mValues(index)
            End Get
            Set(ByVal value As Double)
                ' Only replaces an existing slot; use Add to grow the list.
                If index < 0 OrElse mValues.Length <= index Then _
                    Throw New ArgumentOutOfRangeException("index")
                mValues(index) = value
                mAreYearlyValuesChanged = True
                OnModified()
            End Set
        End Property

        Public Overrides ReadOnly Property IsModified() As Boolean
            Get
                ' True when either a factor changed or the tracker reports a modified property
                ' such as Year.
                If mAreYearlyValuesChanged = False AndAlso mPropertiesTracker.HasModifiedValues = False Then Return False
                Return True
            End Get
        End Property

        ' Property providing access to the properties tracker instance used by the base class to track modification status to values
        Protected Overrides ReadOnly Property PropertiesTracker() As Events.PropertiesTracker
            Get
                Return mPropertiesTracker
            End Get
        End Property

        ''' <summary>
        ''' These two members are private and can only be reached through ICollection; they pass the
        ''' backing array's own answers through.
        ''' </summary>
        Private ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
            Get
                Return mValues.IsSynchronized
            End Get
        End Property

        Private ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
            Get
                Return mValues.SyncRoot
            End Get
        End Property

        Public Sub Add(ByVal factor As Double)
            If factor < 0 Then Throw New ArgumentOutOfRangeException("factor")
            mAreYearlyValuesChanged = True
            If Not mValues Is Nothing Then
                ' Upper bound becomes the old length, so the array grows by one; from length 2 it
                ' becomes length 3 and the new factor goes to index 2.
                ReDim Preserve mValues(mValues.Length)
            Else
                ReDim mValues(0)
            End If
            mValues(mValues.Length - 1) = factor
            OnModified()
        End Sub

        Public Sub RemoveAt(ByVal index As Integer)
            If index < 0 OrElse mValues.Length <= index Then Throw New ArgumentOutOfRangeException("index")
            mAreYearlyValuesChanged = True
            ' Shifts later items left one slot; for [a,b,c] and index 0 this gives [b,c,c], and
            ' the ReDim below drops the duplicate tail to leave [b,c].
            For i As Integer = index To mValues.Length - 2
                mValues(i) = mValues(i + 1)
            Next
            ' Removing the only element gives an upper bound of -1, which is an empty array, not
            ' Nothing.
            ReDim Preserve mValues(mValues.Length - 2)
            OnModified()
        End Sub

        Public Sub Clear()
            mAreYearlyValuesChanged = True
            ' An upper bound of -1 leaves a zero-length array, so callers still see Count 0 rather
            ' than a null array.
            ReDim mValues(-1)
            OnModified()
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements ICollection.GetEnumerator
            ' Enumerates the array as it is now, so Add, RemoveAt or Clear during a loop replace
            ' the array being walked.
            Return mValues.GetEnumerator
        End Function

        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
            mValues.CopyTo(array, index)
        End Sub


        Friend Function GetAttributes() As AttributesCollection
            Dim result As New AttributesCollection
            result.Set("year", mYear, False, Short.MinValue, Short.MaxValue)
            ' Writes factors on one space-joined line that the attributes constructor splits back
            ' apart.
            result.Set("values", String.Join(" ", Convert.ToStringArray(mValues)), False)
            Return result
        End Function
    End Class


    ''' <summary>
    ''' Typed collection of yearly factor sets; every override simply delegates to
    ''' GenericCollection, and only Find adds behaviour.
    ''' </summary>
    <ComVisible(True)>
    <Guid("88C9870B-39B6-4B63-875D-FCCA634D9F77")>
    Public Class OutlayRatesCollection
        Inherits GenericCollection(Of OutlayRates)
        Implements IOutlayRatesCollection

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal items As System.Collections.IEnumerable)
            MyBase.New(items)
        End Sub

        Public Overrides Function Add(ByVal rates As OutlayRates) As Integer
            Return MyBase.Add(rates)
        End Function

        Default Public Overrides ReadOnly Property Item(ByVal index As Integer) As OutlayRates
            Get
                Return MyBase.Item(index)
            End Get
        End Property

        Public Overrides ReadOnly Property Count() As Integer
            Get
                Return MyBase.Count
            End Get
        End Property

        Public Overrides Function Remove(ByVal rates As OutlayRates) As Integer
            Return MyBase.Remove(rates)
        End Function

        Public Overrides Function RemoveAt(ByVal index As Integer) As OutlayRates
            Return MyBase.RemoveAt(index)
        End Function

        Public Overrides Sub Clear()
            MyBase.Clear()
        End Sub

        Public Overrides Function IndexOf(ByVal rates As OutlayRates) As Integer
            Return MyBase.IndexOf(rates)
        End Function

        ''' <summary>
        ''' Linear scan that returns the first entry whose Year matches, or Nothing when no entry
        ''' matches, since the function ends without a Return.
        ''' </summary>
        Public Function Find(ByVal year As Short) As OutlayRates
            For Each rates As OutlayRates In Me
                If rates.Year = year Then Return rates
            Next
        End Function

    End Class
End Namespace
