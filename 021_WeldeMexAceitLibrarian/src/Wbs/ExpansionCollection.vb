' Typed collection of Expansion records exposed to COM through IExpansionCollection. Item and
' Count override the base members only to bind them to the interface. The two Find overloads pass
' the collection itself to the shared Expansion.Find methods.
Imports System
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Collections


Namespace Wbs
<ComVisible(true)> _
<Guid("324977BF-211A-42BB-85BB-A57EE1E47377")> _
Public Class ExpansionCollection
	Inherits GenericCollection(Of Expansion)
	Implements IExpansionCollection

	' **************************************************************************************
	' Constructors
	' **************************************************************************************
	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal items As IEnumerable)
		MyBase.New(items)
	End Sub


	' *********************************************************************************
	' Overrides
	' *********************************************************************************
	Default Public Overrides ReadOnly Property Item(ByVal index As Integer) As Expansion Implements IExpansionCollection.Item
		Get
			Return MyBase.Item(index)
		End Get
	End Property

	Public Overrides ReadOnly Property Count() As Integer Implements IExpansionCollection.Count
		Get
			Return MyBase.Count()
		End Get
	End Property


	' *********************************************************************************
	' Methods
	' *********************************************************************************
	Public Overloads Function Find(ByVal description As String) As Expansion
		' Returns the first item whose description matches case-insensitively, or Nothing.
		Return Expansion.Find(Me, description)
	End Function

	Public Overloads Function Find(ByVal description As String, _
									ByVal expansionId As String) As Expansion
		' Both description and expansion id must match, and null entries are skipped.
		Return Expansion.Find(Me, description, expansionId)
	End Function

End Class
End Namespace
