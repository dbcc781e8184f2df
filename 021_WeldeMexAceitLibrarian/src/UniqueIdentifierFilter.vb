' Text filter node over unique identifiers. Constructors forward the text, relationship, case and
' invert options to TextFilterNode. Item values come from one shared UniqueIdentifierProvider,
' which turns IUniqueIdentifier objects and strings into the text to match.
Imports System
Imports WeldeMex.Aceit.Util.Filtering


Public Class UniqueIdentifierFilter
	Inherits TextFilterNode
	Implements IItemValueProvider

	''' <summary>
	''' Shared by every filter instance; the provider holds no fields.
	''' </summary>
	Private Shared sValueProvider As New UniqueIdentifierProvider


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
		' Private, so only IItemValueProvider callers reach it. Items that are neither identifiers
		' nor strings yield Nothing.
		Return sValueProvider.GetValue(item)
	End Function

End Class
