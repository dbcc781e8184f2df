' Text filter node for equation values. Each constructor only forwards the text, relationship,
' case and invert settings to TextFilterNode. Item values are pulled through one shared
' EquationProvider, so equation objects and plain strings both yield a string to match.
Imports System
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Filtering


Namespace Methodology
<ComVisible(True)> _
<Guid("0D078776-423F-4F58-94BB-1B8DC9B95841")> _
Public Class EquationFilter
	Inherits TextFilterNode
	Implements IItemValueProvider

	''' <summary>
	''' One provider is shared by all EquationFilter instances. It holds no fields, so no per-filter
	''' state passes through it.
	''' </summary>
	Private Shared sValueProvider As New EquationProvider


	' *************************************************************************************
	' Constructors
	' *************************************************************************************
	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal text As String)
		MyBase.New(text)
	End Sub

	Public Sub New(ByVal text As String, _
					ByVal textualRelationship As TextualRelationshipEnum, _
					ByVal caseInsensitive As Boolean)
		MyBase.New(text, textualRelationship, caseInsensitive)
	End Sub

	Public Sub New(ByVal text As String, _
					ByVal textualRelationship As TextualRelationshipEnum, _
					ByVal caseInsensitive As Boolean, _
					ByVal invert As Boolean)
		MyBase.New(text, textualRelationship, caseInsensitive, invert)
	End Sub


	' *************************************************************************************
	' Implement IItemValueProvider
	' *************************************************************************************
	' NOTE: Explicitly implement this method so that its functionality is not exposed on the public interface
	Private Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
		' Private, so callers reach it only through IItemValueProvider. It returns the equation
		' string, the string itself, or Nothing.
		Return sValueProvider.GetValue(item)
	End Function

End Class
End Namespace
