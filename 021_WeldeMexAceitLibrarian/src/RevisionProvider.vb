' Maps a filter item to its date: an IRevision yields its Value, a Date is returned as the boxed
' item itself, and anything else, Nothing included, yields Nothing.
Imports System
Imports WeldeMex.Aceit.Util.Filtering


Public Class RevisionProvider
	Implements IItemValueProvider

	' *************************************************************************************
	' Constructors
	' *************************************************************************************
	Public Sub New()
	End Sub


	' *************************************************************************************
	' Implement IValueProvider
	' *************************************************************************************
	Public Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
		If TypeOf (item) Is IRevision Then 
			Return CType(item, IRevision).Value
		ElseIf TypeOf (item) Is Date Then
			Return item
		Else
			' No conversion from strings is attempted, so a date in text form gives Nothing.
			Return Nothing
		End If
	End Function
	
End Class
