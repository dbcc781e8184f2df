' Shows a LoggedException as a dialog that lists its log entries, one row per entry, with each
' row's Tag holding the inner exception at the same index. The one-argument constructor sets the
' icon from the severity, sets the caption from the message and fills the list. The three-argument
' constructor chains to it and then adjusts the buttons and an optional blurb. Pressing Details or
' double-clicking a row opens the tagged exception, either through Exception.Display or in a
' nested ErrorLogForm.
Option Compare Text

Imports System.Windows.Forms

Imports WeldeMex.Aceit.Util.Drawing

Namespace Exceptions
Public Class ErrorLogForm

    Public Sub New(ByVal ex As LoggedException, ByVal blurb As String, ByVal allowContinue As Boolean)
        ' Chaining first ensures the list, icon and buttons exist before they are adjusted below.
        Me.new(ex)
        Me.ContinueButton.Visible = allowContinue
        Me.ContinueButton.Enabled = allowContinue
        If allowContinue Then
            Me.CloseButton.Text = "&Cancel"
        End If
        If blurb <> String.Empty Then
            Me.BlurbLabel.Text = blurb
            Me.BlurbLabel.Visible = True
            ' Moving the list down and shrinking it by the label height keeps its bottom edge
            ' fixed; a 20-pixel label moves Top down 20 and cuts Height by 20.
            Me.LogView.Height -= Me.BlurbLabel.Height
            Me.LogView.Top += Me.BlurbLabel.Height
        End If
    End Sub

    Public Sub New(ByVal ex As LoggedException)
        MyBase.new()

        Dim index As Integer
        Dim newItem As ListViewItem

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

        ' Set the icon
        Dim iconKind As IconEnum = IconEnum.TriangleExclamation
        ' Any other severity keeps the triangle-exclamation default.
        Select Case ex.Severity
            Case ErrorSeverityEnum.Critical
                iconKind = IconEnum.[Error]
            Case ErrorSeverityEnum.Warning
                iconKind = IconEnum.Warning
            Case ErrorSeverityEnum.Information
                iconKind = IconEnum.Information
        End Select
        Me.Icon = Icons.LoadIcon(16, iconKind)

        Me.Text = ex.Message

        Me.DetailsButton.Enabled = ex.HasInnerExceptions

        ' OnLogResize keeps this single column 24 pixels narrower than the list.
        Me.LogView.Columns.Add("Description", Me.LogView.Width - 24, HorizontalAlignment.Left)
        For index = 0 To ex.LogEntryCount - 1
            newItem = Me.LogView.Items.Add(ex(index))
            ' OnViewDetails reads this Tag to open the exception behind the row.
            newItem.Tag = ex.InnerException(index)
        Next
    End Sub

    Private Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            ' The form can never be resized smaller than the size it first shows at.
            Me.MinimumSize = Me.Size
        Catch ex As System.Exception
            Exception.Display(ex)
        End Try
    End Sub

    Private Sub OnLogResize(ByVal sender As Object, ByVal e As EventArgs) Handles LogView.Resize
        Try
            ' Resize can fire before the constructor adds the column, so the count check avoids
            ' indexing an empty collection.
            If Me.LogView IsNot Nothing AndAlso Me.LogView.Columns.Count > 0 Then
                Me.LogView.Columns(0).Width = Me.LogView.Width - 24
            End If
        Catch ex As System.Exception
            Exception.Display(ex)
        End Try
    End Sub

    Private Sub OnViewDetails(ByVal sender As Object, ByVal e As EventArgs) Handles DetailsButton.Click, LogView.DoubleClick
        Dim selectedTag As Object

        If Me.LogView.SelectedItems.Count = 1 Then
            ' Get the tag for the selected item
            selectedTag = Me.LogView.SelectedItems(0).Tag

            If TypeOf selectedTag Is LoggedException Then
                ' Got a LoggedException object, which can be any of the following:
                '   - a ErrorLogForm if it has LogEntryCount > 0
                '   - a ErrorTraceForm if it has LogEntryCount = 0
                '   - another ErrorLogForm if LogEntryCount = 1 but it has inner exceptions
                Dim ex As LoggedException = DirectCast(selectedTag, LoggedException)
                ' An exception with one entry and inner exceptions skips a one-row list and shows
                ' its first inner exception directly.
                If ex.LogEntryCount = 0 Then
                    Exception.Display(ex)
                ElseIf ex.LogEntryCount = 1 AndAlso ex.HasInnerExceptions Then
                    Exception.Display(ex.InnerException(0))
                Else
                    Dim logForm As New ErrorLogForm(ex)
                    logForm.ShowDialog()
                    ' ShowDialog does not dispose the form, so it is released here after it
                    ' closes.
                    logForm.Dispose()
                    logForm = Nothing
                End If

            ElseIf TypeOf selectedTag Is System.Exception Then
                Exception.Display(DirectCast(selectedTag, System.Exception))

            End If
        End If
    End Sub

End Class
End Namespace
