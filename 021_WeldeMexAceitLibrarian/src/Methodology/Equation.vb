' Holds one equation's text. Parse stores it through a properties tracker that reports changes to
' OnModified and supplies IsModified, and ToString returns the text as stored.
Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Events

Namespace Methodology
	''' <summary>
	''' Represents an equation to be evaluated by a methodology.
	''' </summary>
	<Guid("398C2FD6-29B3-4E88-AD15-901F112BAC6A")> _
	<ComVisible(True)> _
	Public Class Equation
		Inherits ModifiedObjectBase
		Implements IEquation
		Private mEquation As String
		Private mPropertiesTracker As New PropertiesTracker(Me, AddressOf Me.OnModified)

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(ByVal equation As String)
			MyBase.New()

			' The initial text is set directly, bypassing the tracker, so it is not recorded as a
			' change.
			If equation IsNot Nothing Then mEquation = equation
		End Sub

		Public Overrides ReadOnly Property IsModified() As Boolean
			Get
				Return mPropertiesTracker.HasModifiedValues
			End Get
		End Property

		''' <summary>
		''' Private property whose setter sends Parse's value through the tracker so the change is
		''' recorded.
		''' </summary>
		Private Property Parsed() As String
			Get
				Return mEquation
			End Get
			Set(ByVal value As String)
				mPropertiesTracker.SetValue(mEquation, value)
			End Set
		End Property

		Public Sub Parse(ByVal equation As String) Implements IEquation.Parse
			Me.Parsed = equation
		End Sub

		Public Overrides Function ToString() As String Implements IEquation.ToString
			Return mEquation
		End Function

		Public Sub Clear() Implements IEquation.Clear
			mEquation = Nothing
		End Sub
	End Class
End Namespace
