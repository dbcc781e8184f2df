' Typed collection of yearly inflation rate entries whose members forward to the generic base,
' with Find adding a lookup by year.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Xml

Namespace Inflation
<Guid("3F36B86E-9A9B-4689-A2F7-9BABE7343C82")> _
<ComVisible(True)> _
Public Class InflationRatesCollection
	Inherits GenericCollection(Of InflationRates)
	Implements IInflationRatesCollection

#Region " Collection "

	Default Public Overrides ReadOnly Property Item(ByVal index As Integer) As InflationRates
		Get
			Return MyBase.Item(index)
		End Get
	End Property

	Public Overrides ReadOnly Property Count() As Integer
		Get
			Return MyBase.Count
		End Get
	End Property

	Public Overrides Function Add(ByVal rates As InflationRates) As Integer
		Return MyBase.Add(rates)
	End Function

	Public Overrides Function Remove(ByVal rates As InflationRates) As Integer
		Return MyBase.Remove(rates)
	End Function

	Public Overrides Function RemoveAt(ByVal index As Integer) As InflationRates
		Return MyBase.RemoveAt(index)
	End Function

	Public Overrides Sub Clear()
		MyBase.Clear()
	End Sub

	Public Overrides Function IndexOf(ByVal rates As InflationRates) As Integer
		Return MyBase.IndexOf(rates)
	End Function

	''' <summary>
	''' Returns the first entry in order whose Year matches, or Nothing when none does, an empty
	''' collection included; when two entries share a year, the earlier one is returned.
	''' </summary>
	Public Overloads Function Find(ByVal year As Short) As InflationRates Implements IInflationRatesCollection.Find
		For Each rates As InflationRates In Me
			If (rates.Year = year) Then
				Return rates
			End If
		Next
	End Function

#End Region
	Public Sub New()
		MyBase.new()
	End Sub

	''' <summary>
	''' Builds the collection from any enumerable by handing its items to the base constructor.
	''' </summary>
	Public Sub New(ByVal items As System.Collections.IEnumerable)
		MyBase.new(items)
	End Sub
End Class
End Namespace
