Imports System.Drawing
Imports System.Windows.Forms

Imports WeldeMex.Aceit.Util.Drawing

Namespace Exceptions
Friend Class ErrorTraceForm
    Inherits System.Windows.Forms.Form

    Private mExpandedMinimumSize As Size
    Private mExpandedActualHeight As Integer = 0
    Private mGapToButtons As Integer = 0
    ''' <summary>
    ''' Starts True to match the expanded designer layout, and the constructor then collapses it.
    ''' </summary>
    Private mShowingDetails As Boolean = True

    Public Sub New(ByVal label As String, ByVal message As String, _
                   ByVal caption As String, ByVal severity As ErrorSeverityEnum)
        MyBase.new()

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

        ' Set the icon
        Dim iconKind As IconEnum = IconEnum.TriangleExclamation
        Select Case severity
            Case ErrorSeverityEnum.Critical
                iconKind = IconEnum.[Error]
            Case ErrorSeverityEnum.Warning
                iconKind = IconEnum.Warning
            Case ErrorSeverityEnum.Information
                iconKind = IconEnum.Information
        End Select
        Me.Icon = Icons.LoadIcon(16, iconKind)

        Me.Text = caption
        Me.ErrorTextBox.Text = message
        Me.ErrorTextBox.SelectionLength = 0
        Me.SupportLabel.Text = label

        ' Captures the expanded designer size, which the first HideDetails call stores as the
        ' expanded minimum.
        Me.MinimumSize = Me.Size

        ' Compute the gap between the bottom of the text box and the top of the buttons
        Me.mGapToButtons = Me.CloseButton.Top - Me.ErrorTextBox.Bottom

        ' The dialog always opens collapsed, and this first call records the expanded height and
        ' minimum.
        Me.HideDetails()

    End Sub

    Private Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
        Catch ex As System.Exception
            Exception.Display(ex)
        End Try
    End Sub

    Private Sub OnCopy(ByVal sender As Object, ByVal e As EventArgs) Handles CopyButton.Click
        Try
            ' Passing True keeps the text on the clipboard after the application exits.
            Clipboard.SetDataObject(Me.ErrorTextBox.Text, True)
        Catch ex As System.Exception
            Exception.Display(ex)
        End Try
    End Sub

    Private Sub OnDetails(ByVal sender As Object, ByVal e As EventArgs) Handles DetailsButton.Click
        Try
            If Me.mShowingDetails Then
                ' See if "hide" button clicked
                Me.HideDetails()
            Else
                ' Else, show details
                Me.ShowDetails()
            End If
        Catch ex As System.Exception
            Exception.Display(ex)
        End Try

    End Sub

    Private Sub HideDetails()

        Me.mShowingDetails = False
        Me.DetailsButton.Text = "&Details >>"

        Me.ErrorTextBox.Visible = False
        ' Without the bottom anchor the hidden box is not squeezed when the form shrinks, and
        ' ShowDetails restores it.
        Me.ErrorTextBox.Anchor = Me.ErrorTextBox.Anchor And Not AnchorStyles.Bottom

        ' Zero means not yet recorded, so only the first call, from the constructor, saves the
        ' height.
        If Me.mExpandedActualHeight = 0 Then
            'Save the expanded form's actual height (only once).
            'We save it here instead of during form load so that it is the actual height.
            Me.mExpandedActualHeight = Me.Height
        End If

        'Save the form's minimum size (only once).
        If Me.mExpandedMinimumSize.IsEmpty Then
            Me.mExpandedMinimumSize = Me.MinimumSize
        End If
        ' The height minimum drops to zero so the shrink below is not blocked; it removes 248 - 64
        ' = 184 pixels.
        Me.MinimumSize = New Size(Me.MinimumSize.Width, 0)

        'Shrink the form
        Me.Height -= Me.DetailsButton.Top - Me.ErrorTextBox.Top

        'Lock-in collapsed height (mins/maxes get reset after shrinking form)
        Me.MinimumSize = New Size(Me.MinimumSize.Width, Me.Height)
        ' Minimum and maximum heights match, so only the width can be dragged while collapsed.
        Me.MaximumSize = New Size(System.Windows.Forms.SystemInformation.MaxWindowTrackSize.Width, Me.Height)

    End Sub

    Private Sub ShowDetails()

        ' The collapsed maximum is cleared before the height is restored, because it would
        ' otherwise cap the new height.
        Me.mShowingDetails = True
        Me.DetailsButton.Text = "<< &Details"

        'Un-lock maxes
        Me.MaximumSize = Nothing

        'Return to original size
        Me.Height = Me.mExpandedActualHeight
        Me.MinimumSize = Me.mExpandedMinimumSize

        ' Refits the box above the buttons with the saved gap: 249 - 64 - 9 = 176 at designer
        ' size.
        Me.ErrorTextBox.Height = Me.CloseButton.Top - Me.ErrorTextBox.Top - Me.mGapToButtons
        ' The anchor is restored only after sizing, so the box stretches with later resizes.
        Me.ErrorTextBox.Anchor = Me.ErrorTextBox.Anchor Or AnchorStyles.Bottom

        Me.ErrorTextBox.Visible = True

    End Sub


End Class
End Namespace
