' Extracts identifier text for both filtering and sorting. GetValue and Compare both go through
' GetStringValue, so an IUniqueIdentifier and a plain string with equal text filter and sort
' alike.
Imports System
Imports WeldeMex.Aceit.Util.Filtering


Public Class UniqueIdentifierProvider
	Implements IItemValueProvider
	Implements IComparer

	' *************************************************************************************
	' Constructors
	' *************************************************************************************
	Public Sub New()
	End Sub


	' *************************************************************************************
	' Implement IValueProvider
	' *************************************************************************************
	Public Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
		Return GetStringValue(item)
	End Function


	' *************************************************************************************
	' Implement IComparer
	' *************************************************************************************
	Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
		' String.Compare is culture-aware and case-sensitive and ranks Nothing below any string,
		' so unsupported items sort first. For example, Compare("b", an identifier whose Value is
		' "a") is positive, and Compare(Nothing, Nothing) is 0.
		Return String.Compare(GetStringValue(x), GetStringValue(y))
	End Function


	' *************************************************************************************
	' Methods
	' *************************************************************************************
	Private Function GetStringValue(ByVal item As Object) As String
		If TypeOf (item) Is IUniqueIdentifier Then 
			Return CType(item, IUniqueIdentifier).Value
		ElseIf TypeOf (item) Is String Then 
			Return CType(item, String)
		Else
			Return Nothing
		End If
	End Function

End Class
