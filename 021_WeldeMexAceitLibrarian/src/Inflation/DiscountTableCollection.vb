' Typed collection of discount tables, owned by either an InflationTable or a DiscountSet, with
' the owner handed to the generic base. Most members forward to the base, and Find adds a search
' for the closest year.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Workspace

Namespace Inflation
<Guid("335AA6EA-EB08-45B2-8EAB-C2405B02D8CF")> _
<ComVisible(True)> _
Public Class DiscountTableCollection
	Inherits GenericCollection(Of DiscountTable)
	Implements IDiscountTableCollection

	Public Sub New(ByVal owner As InflationTable)
		MyBase.new(owner)
	End Sub

	Public Sub New(ByVal owner As DiscountSet)
		MyBase.new(owner)
	End Sub

	Default Public Overrides ReadOnly Property Item(ByVal index As Integer) As DiscountTable
		Get
			Return MyBase.Item(index)
		End Get
	End Property

	Public Overrides ReadOnly Property Count() As Integer
		Get
			Return MyBase.Count
		End Get
	End Property

	Public Overrides Function Add(ByVal DiscountTable As DiscountTable) As Integer
		Return MyBase.Add(DiscountTable)
	End Function

	Public Overrides Function Remove(ByVal DiscountTable As DiscountTable) As Integer
		Return MyBase.Remove(DiscountTable)
	End Function

	Public Overrides Function RemoveAt(ByVal index As Integer) As DiscountTable
		Return MyBase.RemoveAt(index)
	End Function

	Public Overrides Sub Clear()
		MyBase.Clear()
	End Sub

	Public Overloads Function IndexOf(ByVal discountTable As DiscountTable) As Integer
		Return MyBase.IndexOf(discountTable)
	End Function

	''' <summary>
	''' Without closestMatch it returns the exact-year table or Nothing. With closestMatch, an exact
	''' hit returns at once; otherwise the table with the smallest year distance wins, the earlier
	''' year breaks ties, and Nothing comes back only for an empty collection. Searching for 2007
	''' among 2005 and 2009 keeps 2005, while searching for 2008 gives a difference of 1 - 3 = -2,
	''' so 2009 replaces 2005.
	''' </summary>
	Public Overloads Function Find(ByVal year As Short, Optional ByVal closestMatch As Boolean = False) As DiscountTable
		If (Not closestMatch) Then
			Return DiscountTable.Find(Me, year)
		Else
			' Search for the closest match, preferring the earlier year on a tie.
			Dim ctAbove As DiscountTable = Nothing
			For Each dt As DiscountTable In Me
				If (dt.EffectiveYear = year) Then
					Return dt
				ElseIf (ctAbove Is Nothing) Then
					ctAbove = dt
				Else
					' If this discount table is closer than the one we have, use it
					Dim difference As Short = Math.Abs(dt.EffectiveYear - year) - Math.Abs(ctAbove.EffectiveYear - year)
					If (difference < 0) OrElse ((difference = 0) AndAlso (dt.EffectiveYear < ctAbove.EffectiveYear)) Then
						ctAbove = dt
					End If
				End If
			Next
			Return ctAbove
		End If
	End Function
End Class
End Namespace
