' Holds discount rates for one year count and discounts future amounts to present value.
' DiscountRates keeps a year count with a nominal and a real rate, both NaN until given. Every
' change goes through a properties tracker that calls OnModified and feeds IsModified. The object
' is built from an attribute collection and written back to one under the same three keys.
' DiscountRatesCollection holds these objects and finds one by its year count.
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Xml

Namespace Inflation

    <ComVisible(True), _
    Guid("298991E7-5147-4F41-9C6A-39B48FE6F96B")> _
    Public Class DiscountRates
        Inherits Events.ModifiedObjectBase
        Implements IDiscountRates


        ''' <summary>
        ''' Records field changes for this object and calls OnModified when one changes; IsModified
        ''' reads its state.
        ''' </summary>
        Private mPropertiesTracker As New Events.PropertiesTracker(Me, AddressOf Me.OnModified)
        Private mYears As Short
        ''' <summary>
        ''' NaN marks a rate that has not been given; both rates start this way, and the attribute
        ''' constructor also uses NaN as their default.
        ''' </summary>
        Private mNominal As Double = Double.NaN
        Private mReal As Double = Double.NaN


        ''' <summary>
        ''' Divides futureValue by (1 + discountRate) raised to years minus an offset set by method:
        ''' 0 for end of year, 0.5 for middle and 1 for beginning. At rate 0.1, value 110 and 1
        ''' year, end of year gives 100, middle gives about 104.88, and beginning gives 110 because
        ''' the exponent is 0. Any other method value throws ArgumentException.
        ''' </summary>
        Public Shared Function GetPresentValue(ByVal method As DiscountMethodEnum, ByVal discountRate As Double, ByVal futureValue As Double, ByVal years As Integer) As Double
            Dim offset As Double
            If method = DiscountMethodEnum.EndOfYear Then
                offset = 0
            ElseIf method = DiscountMethodEnum.MiddleOfYear Then
                offset = 0.5
            ElseIf method = DiscountMethodEnum.BeginningOfYear Then
                offset = 1
            Else
                Throw New ArgumentException("Invalid discount method")
            End If
            Return futureValue * (1 / System.Math.Pow(1 + discountRate, years - offset))
        End Function

        ''' <summary>
        ''' Linear interpolation of the chosen rate between two entries by year count. With low at 5
        ''' years and 0.03 and high at 10 years and 0.05, years 7 gives 0.02 / 5 * 2 + 0.03 = 0.038.
        ''' Years outside the pair extrapolate along the same line. Low and high need different
        ''' Years, and type must be Nominal or Real, or Rate throws.
        ''' </summary>
        Public Shared Function GetInterpolatedRate(ByVal low As DiscountRates, ByVal high As DiscountRates, ByVal years As Short, ByVal type As DiscountRateEnum) As Double
            Return (high.Rate(type) - low.Rate(type)) / (high.Years - low.Years) * (years - low.Years) + low.Rate(type)
        End Function


        Public Sub New(ByVal years As Short)
            Me.mYears = years
        End Sub

        ''' <summary>
        ''' Reads the three keys that GetAttributes writes, passing 0 as the default year count and
        ''' NaN as the default for each rate.
        ''' </summary>
        Public Sub New(ByVal attributes As AttributesCollection)
            Me.mYears = attributes("years", CShort(0), Short.MinValue, Short.MaxValue)
            Me.mNominal = attributes("nominal", Double.NaN, Double.NegativeInfinity, Double.PositiveInfinity)
            Me.mReal = attributes("real", Double.NaN, Double.NegativeInfinity, Double.PositiveInfinity)
        End Sub


        Public Property Years() As Short Implements IDiscountRates.Years
            Get
                Return Me.mYears
            End Get
            Set(ByVal value As Short)
                ' Assigning through the tracker rather than to the field directly is what marks
                ' the object modified.
                Me.mPropertiesTracker.SetValue(Me.mYears, value)
            End Set
        End Property

        ''' <summary>
        ''' Dispatches on type to the private Nominal and Real properties so that sets pass through
        ''' the tracker; a type that is neither throws ArgumentException on both get and set.
        ''' </summary>
        Public Property Rate(ByVal type As DiscountRateEnum) As Double Implements IDiscountRates.Rate
            Get
                If type = DiscountRateEnum.Nominal Then
                    Return Me.Nominal
                End If
                If type = DiscountRateEnum.Real Then
                    Return Me.Real
                End If
                Throw New ArgumentException("Invalid rate type")
            End Get
            Set(ByVal value As Double)
                If type = DiscountRateEnum.Nominal Then
                    Me.Nominal = value
                ElseIf type = DiscountRateEnum.Real Then
                    Me.Real = value
                Else
                    Throw New ArgumentException("Invalid rate type")
                End If
            End Set
        End Property

        Protected Overrides ReadOnly Property PropertiesTracker() As Events.PropertiesTracker
            Get
                Return Me.mPropertiesTracker
            End Get
        End Property

        Private Property Nominal() As Double
            Get
                Return Me.mNominal
            End Get
            Set(ByVal value As Double)
                Me.mPropertiesTracker.SetValue(Me.mNominal, value)
            End Set
        End Property

        Private Property Real() As Double
            Get
                Return Me.mReal
            End Get
            Set(ByVal value As Double)
                Me.mPropertiesTracker.SetValue(Me.mReal, value)
            End Set
        End Property

        Public Overloads Overrides ReadOnly Property IsModified() As Boolean
            Get
                Return Me.mPropertiesTracker.HasModifiedValues
            End Get
        End Property


        ''' <summary>
        ''' Applies the shared formula with this object's rate of the given type; periods takes the
        ''' place of years.
        ''' </summary>
        Public Function GetPresentValue(ByVal method As DiscountMethodEnum, ByVal type As DiscountRateEnum, ByVal futureValue As Double, ByVal periods As Integer) As Double Implements IDiscountRates.GetPresentValue
            Return GetPresentValue(method, Me.Rate(type), futureValue, periods)
        End Function

        ''' <summary>
        ''' Writes the same keys that the attribute constructor reads, so saving and reloading keeps
        ''' an object's year count and rates.
        ''' </summary>
        Friend Function GetAttributes() As AttributesCollection
            Dim attributes As New AttributesCollection()
            attributes.Set("years", Me.mYears, False, Short.MinValue, Short.MaxValue)
            attributes.Set("nominal", Me.mNominal, True, Double.NegativeInfinity, Double.PositiveInfinity)
            attributes.Set("real", Me.mReal, True, Double.NegativeInfinity, Double.PositiveInfinity)
            Return attributes
        End Function

    End Class


    <ComVisible(True), _
   Guid("E15A71E4-48E3-4C5D-AB69-567447B95B18")> _
   Public Class DiscountRatesCollection
        Inherits Collections.GenericCollection(Of DiscountRates)
        Implements IDiscountRatesCollection


        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Fills the collection from items through the base constructor.
        ''' </summary>
        Public Sub New(ByVal items As IEnumerable)
            MyBase.New(items)
        End Sub


        Default Public Overloads Overrides ReadOnly Property Item(ByVal index As Integer) As DiscountRates Implements IDiscountRatesCollection.Item
            Get
                Return MyBase.Item(index)
            End Get
        End Property

        Public Overloads Overrides ReadOnly Property Count() As Integer Implements IDiscountRatesCollection.Count
            Get
                Return MyBase.Count()
            End Get
        End Property

        Public Overloads Overrides Function Add(ByVal rates As DiscountRates) As Integer
            Return MyBase.Add(rates)
        End Function

        Public Overloads Overrides Function Remove(ByVal rates As DiscountRates) As Integer
            Return MyBase.Remove(rates)
        End Function

        Public Overloads Overrides Function RemoveAt(ByVal index As Integer) As DiscountRates
            Return MyBase.RemoveAt(index)
        End Function

        Public Overrides Sub Clear()
            MyBase.Clear()
        End Sub

        Public Function IndexOf(ByVal rates As DiscountRates) As Integer
            Return MyBase.IndexOf(rates)
        End Function

        ''' <summary>
        ''' Linear scan that returns the first entry whose Years equals years. With no match the
        ''' function ends without a Return and yields Nothing, so callers must check for it.
        ''' </summary>
        Public Function Find(ByVal years As Short) As DiscountRates
            For Each rates As DiscountRates In Me
                If rates.Years = years Then
                    Return rates
                End If
            Next
        End Function

    End Class

End Namespace
