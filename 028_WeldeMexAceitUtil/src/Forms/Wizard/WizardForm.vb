' Hosts a wizard that shows one card at a time in WizardPanel and keeps the cards passed going
' forward on a stack for Back. Next asks the active card to Leave and either moves to the card it
' returns or finishes. Finish raises the cancellable WizardFinishing event, then closes with OK
' and raises WizardFinished. The button states and AcceptButton are recomputed whenever the card
' changes, the card signals CardChanging, or HasNext or CanFinish is set. Option Compare Text
' makes string comparisons in this file case-insensitive.
Option Compare Text

Namespace Forms.Wizard
Public Class WizardForm
    Inherits System.Windows.Forms.Form
    Implements IHelpConsumer

#Region " Events "
    Protected Event WizardFinishing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    Public Event WizardFinished(ByVal sender As Object, ByVal e As System.EventArgs)
#End Region

#Region " Private Members "
    ''' <summary>
    ''' Declared WithEvents, so reassigning it moves the CardChanging handler to the new card.
    ''' </summary>
    Private WithEvents mActiveCard As WizardCardBase
    ''' <summary>
    ''' Holds the cards left going forward; popping one is how Back finds the previous card.
    ''' </summary>
    Private mCardStack As New System.Collections.Generic.Stack(Of WizardCardBase)
    Private mHelpKeyword As String
    Private mHelpProvider As System.Windows.Forms.HelpProvider
    ''' <summary>
    ''' Set by the owner and combined with the active card's own direction check in UpdateButtons.
    ''' </summary>
    Private mHasNext As Boolean
    Private mCanFinish As Boolean
#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Sub New(ByVal helpKeyword As String)
        Me.New()

        ' In Visual Basic a Nothing keyword compares equal to String.Empty, so neither value sets
        ' up help.
        If helpKeyword <> String.Empty Then
            'Set the help provider...
            mHelpKeyword = helpKeyword
            mHelpProvider = Help.GetHelpProvider(Me)

            ShowHelpButton.Enabled = mHelpProvider IsNot Nothing
        End If
    End Sub

#Region " Properties "
    Public ReadOnly Property ActiveCard() As WizardCardBase
        Get
            Return mActiveCard
        End Get
    End Property

    Public Property HasNext() As Boolean
        Get
            Return mHasNext
        End Get
        Set(ByVal value As Boolean)
            ' Each set refreshes the buttons at once.
            mHasNext = value

            ' Update the buttons...
            UpdateButtons()
        End Set
    End Property

    Public Property CanFinish() As Boolean
        Get
            Return mCanFinish
        End Get
        Set(ByVal value As Boolean)
            mCanFinish = value

            ' Update the buttons...
            UpdateButtons()
        End Set
    End Property

    Protected ReadOnly Property HelpKeyword() As String Implements IHelpConsumer.HelpKeyword
        Get
            Return mHelpKeyword
        End Get
    End Property
#End Region

#Region " Navigation "
    Private Sub OnBack(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles BackButton.Click

        Try
            ' Errors from Leave are ignored so that a card that cannot leave cleanly never blocks
            ' going back.
            mActiveCard.Leave(WizardCardDirectionEnum.Backward)
        Catch ex As Exception
            'Just suck it up...
        End Try

        Try
            MoveBack()
        Catch ex As Exception
            Exceptions.Exception.Display(ex)
        End Try
    End Sub

    Private Sub OnNext(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles NextButton.Click

        Try
            Dim nextCard As WizardCardBase

            ' Leave returns the card to move to; Nothing makes Next act as Finish.
            nextCard = mActiveCard.Leave(WizardCardDirectionEnum.Forward)
            If nextCard IsNot Nothing Then
                MoveNext(nextCard)
            Else
                Finish()
            End If
        Catch ex As Exception
            Exceptions.Exception.Display(ex)
        End Try
    End Sub

    Private Sub OnFinish(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles FinishButton.Click

        Try
            ' The value returned by Leave is not used; finishing goes ahead unless Leave throws.
            mActiveCard.Leave()

            Finish()
        Catch ex As Exception
            Exceptions.Exception.Display(ex)
        End Try
    End Sub

    Private Sub OnCardChanging(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles mActiveCard.CardChanging
        UpdateButtons()
    End Sub
#End Region

#Region " Card Navigation "
    Protected Sub MoveNext(ByVal nextCard As WizardCardBase)

        If nextCard IsNot Nothing Then
            'OK, if we have an active card, then push it on the stack...
            If mActiveCard IsNot Nothing Then
                ' Pushing the current card before switching lets Back return to it; a Nothing card
                ' changes nothing.
                mCardStack.Push(mActiveCard)
            End If

            SetActiveCard(nextCard, WizardCardDirectionEnum.Forward)
        End If
    End Sub

    Protected Sub MoveBack()

        'Pop the cards from lifo stack
        If mCardStack.Count > 0 Then
            Dim nextCard As WizardCardBase

            nextCard = mCardStack.Pop()
            SetActiveCard(nextCard, WizardCardDirectionEnum.Backward)
        End If
    End Sub

    Protected Overridable Sub Finish()
        Dim args As New System.ComponentModel.CancelEventArgs

        'Fire the validate event...
        RaiseEvent WizardFinishing(Me, args)

        If Not args.Cancel Then
            DialogResult = System.Windows.Forms.DialogResult.OK
            Close()

            'Fire the validated event...
            RaiseEvent WizardFinished(Me, New System.EventArgs)
        End If
    End Sub
#End Region

#Region " Helpers "
    Protected Sub SetActiveCard(ByVal card As WizardCardBase)
        SetActiveCard(card, WizardCardDirectionEnum.None)
    End Sub

    Protected Sub SetActiveCard(ByVal card As WizardCardBase, ByVal direction As WizardCardDirectionEnum)
        ' Enter runs before the card's container is added to the emptied panel. The field is set
        ' before UpdateButtons so that the buttons reflect the new card.
        Me.WizardPanel.Controls.Clear()

        card.Enter(direction)
        Me.WizardPanel.Controls.Add(card.Container)
        mActiveCard = card

        UpdateButtons()

        Try
            Dim focus As System.Windows.Forms.Control

            ' Focus errors are ignored because the form may not be visible yet.
            focus = card.DefaultFocus
            If Not focus Is Nothing Then
                Me.ActiveControl = focus
            End If
        Catch ex As Exception
            'Just suck it up...assume we are not visible or cannot focus...
        End Try
    End Sub

    Private Sub UpdateButtons()
        ' Each button needs its own flag, an active card, and the card's default indexed member
        ' returning true for that direction; Back also needs a card on the stack.
        BackButton.Enabled = (mCardStack.Count > 0) AndAlso _
                             (mActiveCard IsNot Nothing) AndAlso _
                             mActiveCard(WizardCardDirectionEnum.Backward)
        NextButton.Enabled = mHasNext AndAlso _
                             (mActiveCard IsNot Nothing) AndAlso _
                             mActiveCard(WizardCardDirectionEnum.Forward)
        FinishButton.Enabled = mCanFinish AndAlso _
                               (mActiveCard IsNot Nothing) AndAlso _
                               mActiveCard(WizardCardDirectionEnum.None)

        'Set the accept button...
        If FinishButton.Enabled AndAlso _
           Not NextButton.Enabled Then
            AcceptButton = FinishButton
        ElseIf NextButton.Enabled Then
            AcceptButton = NextButton
        Else
            'Backup plan...
            If BackButton.Enabled Then
                AcceptButton = BackButton
            Else
                AcceptButton = CloseButton
            End If
        End If
    End Sub
#End Region

    Private Function GetHelpButton() As System.Windows.Forms.Button Implements IHelpConsumer.GetHelpButton
        ' Gives IHelpConsumer callers the form's help button.
        Return Me.ShowHelpButton
    End Function

End Class
End Namespace
