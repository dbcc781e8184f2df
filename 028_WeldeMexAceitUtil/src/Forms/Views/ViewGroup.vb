Option Compare Text

Namespace Forms.Views

''' <summary>
''' A named, prioritised list of views. Views returns the live list, so merging another group with
''' the same name appends to this one.
''' </summary>
Public Class ViewGroup

	'* The name of the group for the purposes of merging groups
	Private mName As String

	'* The priority of the group for the purposes of merging groups
	Private mPriority As Decimal

	'* The views in the form
	Private mViews As New ArrayList


	Public Sub New(ByVal name As String, ByVal priority As Decimal, ByVal views As ICollection)
		mName = name
		mPriority = priority

		mViews.AddRange(views)
	End Sub


	Public Sub New(ByVal name As String, ByVal priority As Decimal, ByVal ParamArray views() As View)
		mName = name
		mPriority = priority

		mViews.AddRange(views)
	End Sub


	Public ReadOnly Property Priority() As Decimal
		Get
			Return mPriority
		End Get
	End Property


	Public ReadOnly Property Name() As String
		Get
			Return mName
		End Get
	End Property


	Public ReadOnly Property Views() As ArrayList
		Get
			Return mViews
		End Get
	End Property

End Class

End Namespace
