' Holds one year's escalation, compound and composite rates, with NaN marking a rate that has not
' been given. Property setters go through a properties tracker whose callback raises OnModified,
' while both constructors assign the fields directly, so a new or freshly parsed entry starts
' unmodified. GetAttributes and the attribute constructor use the same names and ranges, so an
' entry that is written out reads back with the same values.
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Xml

Namespace Inflation
<Guid("EBFE427B-DA7B-459F-8E62-6D6219A81478")> _
<ComVisible(True)> _
Public Class InflationRates
	Inherits ModifiedObjectBase
	Implements IInflationRates

#Region " Rates "

	Public Property Year() As Short Implements IInflationRates.Year
		Get
			Return mYear
		End Get
		Set(ByVal value As Short)
			mPropertiesTracker.SetValue(mYear, value)
		End Set
	End Property
	Private mYear As Short

	Public Property Escalation() As Double Implements IInflationRates.Escalation
		Get
			Return mEscalation
		End Get
		Set(ByVal value As Double)
			mPropertiesTracker.SetValue(mEscalation, value)
		End Set
	End Property
	Private mEscalation As Double = Double.NaN

	Public Property Compound() As Double Implements IInflationRates.Compound
		Get
			Return mCompound
		End Get
		Set(ByVal value As Double)
			mPropertiesTracker.SetValue(mCompound, value)
		End Set
	End Property
	Private mCompound As Double = Double.NaN

	Public Property Composite() As Double
		Get
			Return mComposite
		End Get
		Set(ByVal value As Double)
			mPropertiesTracker.SetValue(mComposite, value)
		End Set
	End Property
	Private mComposite As Double = Double.NaN

#End Region
#Region " Collection "

	''' <summary>
	''' Only the properties tracker counts here, since the entry has no aggregated children.
	''' </summary>
	Public Overrides ReadOnly Property IsModified() As Boolean
		Get
			Return mPropertiesTracker.HasModifiedValues
		End Get
	End Property

	Protected Overrides ReadOnly Property PropertiesTracker() As PropertiesTracker
		Get
			Return mPropertiesTracker
		End Get
	End Property
#End Region
#Region " From xml "

	Friend Function GetAttributes() As AttributesCollection
		Dim attributes As New AttributesCollection
		' Year is always written, and the three rates accept any value from negative to positive
		' infinity.
		attributes.Set("year", mYear, False, Short.MinValue, Short.MaxValue)
		attributes.Set("escalation", mEscalation, True, Double.NegativeInfinity, Double.PositiveInfinity)
		attributes.Set("compound", mCompound, True, Double.NegativeInfinity, Double.PositiveInfinity)
		attributes.Set("composite", mComposite, True, Double.NegativeInfinity, Double.PositiveInfinity)
		Return attributes
	End Function

#End Region
	Public Sub New(ByVal year As Short)
		mYear = year
	End Sub

	Public Sub New(ByVal attributes As AttributesCollection)
		' A missing year becomes 0, and missing rates stay NaN.
		mYear = attributes("year", CShort(0), Short.MinValue, Short.MaxValue)
		mEscalation = attributes("escalation", Double.NaN, Double.NegativeInfinity, Double.PositiveInfinity)
		mCompound = attributes("compound", Double.NaN, Double.NegativeInfinity, Double.PositiveInfinity)
		mComposite = attributes("composite", Double.NaN, Double.NegativeInfinity, Double.PositiveInfinity)
	End Sub

	''' <summary>
	''' Initialized before either constructor body runs, so that tracked property changes call
	''' OnModified.
	''' </summary>
	Private mPropertiesTracker As New PropertiesTracker(Me, New ModifiedEventDelegate(AddressOf Me.OnModified))
End Class
End Namespace
