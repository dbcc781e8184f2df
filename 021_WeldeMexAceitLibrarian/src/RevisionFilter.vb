' Date filter node for revision values. Constructors pass the date, temporal relationship and
' invert flag to DateTimeFilterNode. Item values are read through one shared RevisionProvider,
' which turns IRevision objects and Date values into the date to test.
Imports System
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Filtering


<ComVisible(True)> _
<Guid("65C45568-7DFA-4FDD-915B-C04CF5761C64")> _
Public Class RevisionFilter
	Inherits DateTimeFilterNode
	Implements IItemValueProvider

	''' <summary>
	''' Shared by all RevisionFilter instances. RevisionProvider has no fields, so nothing is kept
	''' between calls.
	''' </summary>
	Private Shared sValueProvider As New RevisionProvider


	' *************************************************************************************
	' Constructors
	' *************************************************************************************
	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal value As Date)
		MyBase.New(value)
	End Sub

	Public Sub New(ByVal value As Date, _
					ByVal temporalRelationship As TemporalRelationshipEnum)
		MyBase.New(value, temporalRelationship)
	End Sub

	Public Sub New(ByVal value As Date, _
					ByVal temporalRelationship As TemporalRelationshipEnum, _
					ByVal invert As Boolean)
		MyBase.New(value, temporalRelationship, invert)
	End Sub
	
	
	' *************************************************************************************
	' Implement IValueProvider
	' *************************************************************************************
	' NOTE: Explicitly implement this method so that its functionality is not exposed on the public interface
	Private Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
		' Private, so it is reachable only through IItemValueProvider. It yields Nothing for items
		' that are neither IRevision nor Date.
		Return sValueProvider.GetValue(item)
	End Function
	
End Class
