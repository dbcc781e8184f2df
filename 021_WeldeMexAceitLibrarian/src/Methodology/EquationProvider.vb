' Maps a filter item to the text that is compared: an IEquationString yields its Value, a String
' is returned as is, and anything else, Nothing included, yields Nothing.
Imports System
Imports WeldeMex.Aceit.Util.Filtering


Namespace Methodology
Public Class EquationProvider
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
		If TypeOf (item) Is IEquationString Then 
			Return CType(item, IEquationString).Value
		ElseIf TypeOf (item) Is String Then 
			Return item
		Else
			' Unrecognised items give Nothing rather than their ToString text, so they carry no
			' value to compare.
			Return Nothing
		End If
	End Function

End Class
End Namespace
