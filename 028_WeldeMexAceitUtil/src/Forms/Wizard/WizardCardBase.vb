Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms

Namespace Forms.Wizard

''' <summary>Base class for all cards in a wizard</summary>
Public Class WizardCardBase
	Inherits System.Windows.Forms.UserControl
	Implements IDisposable

	'*
	'* EVENTS
	'*
	Public Event CardLeaving(ByVal sender As Object, ByVal e As WizardCardLeavingEventArgs)
	Public Event CardEntering(ByVal sender As Object, ByVal e As WizardCardEventArgs)
	Public Event CardChanging(ByVal sender As Object, ByVal e As EventArgs)


	'*
	'* OWNED AND INHERITED PROPERTIES
	'*
	Protected mWizard As WizardForm
	''' <summary>
	''' The control placed in the wizard panel: the card itself, a new full-size panel, or one
	''' passed in.
	''' </summary>
	Protected mContainer As Control


	'*
	'* CONSTRUCTOR
	'*
	'* Constructor
	Protected Sub New()

	End Sub

	'* Constructor
	Public Sub New(ByVal wizard As WizardForm)
		Me.New(wizard, False)
	End Sub

	'* Constructor
	Public Sub New(ByVal wizard As WizardForm, ByVal selfContained As Boolean)
		'* Own values
		mWizard = wizard

		'* Add to wizard
		If selfContained Then
			mContainer = Me
		Else
			Dim panel As New Panel
			With panel
				.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
				.Location = New Point(0, 0)
				' Matches the wizard panel's size and is anchored on all sides, so it follows the
				' panel when resized.
				.Size = New Size(wizard.WizardPanel.Size.Width, wizard.WizardPanel.Size.Height)
			End With

			mContainer = panel
		End If

		wizard.WizardPanel.Controls.Add(mContainer)
	End Sub


	''' <summary>
	''' Passing Nothing adds nothing to the wizard and leaves Container as Nothing.
	''' </summary>
	Public Sub New(ByVal wizard As WizardForm, ByVal container As Control)
		'* Own values
		mWizard = wizard

		'* Add to wizard
		If container IsNot Nothing Then
			mContainer = container
			wizard.WizardPanel.Controls.Add(container)
		End If
	End Sub


	'*
	'* PROPERTIES
	'*
	''' <summary>Gets the container for this view</summary>
	Public ReadOnly Property Container() As Control
		Get
			Return mContainer
		End Get
	End Property


	''' <summary>Gets, when overriden in a derived class, whether or not the successor can be navigated to given the direction</summary>
	''' <param name="direction">The direction which the successor should be navigated</param>
	Default Public Overridable ReadOnly Property CanLeave(ByVal direction As WizardCardDirectionEnum) As Boolean
		Get
			Return True
		End Get
	End Property


	''' <summary>Gets, when overriden in a derived class, the default focused control</summary>
	Public Overridable ReadOnly Property DefaultFocus() As Control
		Get
			Return Nothing
		End Get
	End Property


	'*
	'* PUBLIC METHODS
	'*
	'* Entering the card
	Public Sub Enter(ByVal direction As WizardCardDirectionEnum)
		Dim e As New WizardCardEventArgs(direction)

		'* Call protected handler
		Try
			' The base OnEnter throws NotSupportedException, so overriding is optional. Any other
			' exception skips the event.
			Me.OnEnter(e)
		Catch ex As NotSupportedException

		End Try

		RaiseEvent CardEntering(Me, e)
	End Sub

	'* Leaving the card
	Public Function [Leave]() As WizardCardBase
		' Always returns Nothing; use the overload with a direction to get the next card.
		Me.Leave(WizardCardDirectionEnum.None)
		Return Nothing
	End Function

	'* Leaving the card
	Public Function [Leave](ByVal direction As WizardCardDirectionEnum) As WizardCardBase
		Dim e As New WizardCardLeavingEventArgs(direction)

		'* Call protected handler
		Try
			Me.OnLeave(e)
		Catch ex As NotSupportedException

		End Try

		' Handlers run after OnLeave and may still set NextCard.
		RaiseEvent CardLeaving(Me, e)

		'* Return
		If direction = WizardCardDirectionEnum.Forward Then
			' NextCard is returned only when moving forward; otherwise the result is Nothing, even
			' if NextCard was set.
			Return e.NextCard
		Else
			Return Nothing
		End If
	End Function

	'* Dispose
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		'* Dispose
		Me.Dispose(True)
		MyBase.Dispose()
	End Sub

	''' <summary>
	''' Derived cards put their cleanup here; the public Dispose calls this overload, then the base disposal.
	''' </summary>
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		'* No default behavior
	End Sub


	'*
	'* PROTECTED METHODS
	'*
	'* Entering
	Protected Overridable Sub OnEnter(ByVal e As WizardCardEventArgs)
		Throw New NotSupportedException
	End Sub

	'* Leaving
	Protected Overridable Sub OnLeave(ByVal e As WizardCardLeavingEventArgs)
		Throw New NotSupportedException
	End Sub

	'* Display if meets requirements
	Protected Sub StateChange()
		RaiseEvent CardChanging(Me, New EventArgs())
	End Sub

End Class


'*
'* EVENT ARGS
'*
Public Class WizardCardEventArgs
	Inherits EventArgs


	'*
	'* CONSTRUCTOR
	'*
	Public Sub New(ByVal direction As WizardCardDirectionEnum)
		Me.Direction = direction
	End Sub


	Public ReadOnly Direction As WizardCardDirectionEnum

End Class


Public Class WizardCardLeavingEventArgs
	Inherits WizardCardEventArgs


	'*
	'* CONSTRUCTOR
	'*
	Public Sub New(ByVal direction As WizardCardDirectionEnum)
		MyBase.New(direction)
	End Sub


	Public NextCard As WizardCardBase

End Class

End Namespace
