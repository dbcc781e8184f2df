' Shows one or more progress bars, each wrapped in a ProgressTask, stacked vertically above a
' cancel button. Task 0 is created in the constructor from the action text and the form. AddTask
' stacks each new panel below the last one and pushes the button and the form's bottom down by the
' added height. RemoveTask reverses this and moves the later panels up. On load, the Status and
' Cancel feature flags decide whether the status label and the button stay or are hidden, and the
' form shrinks to match. Option Compare Text makes FindTask's name match case-insensitive.
Option Compare Text
Option Strict On

Imports System
Imports System.Windows.Forms

Imports WeldeMex.Aceit.Util.Exceptions.Exception

Namespace Progress
    Public Class ProgressForm

#Region " Construction "

        Public Sub New()
            Me.New(CType(0, ProgressFeaturesFlags), CType(Nothing, String), _
             CType(Nothing, System.Drawing.Icon))
        End Sub

        Public Sub New(ByVal features As ProgressFeaturesFlags)
            Me.New(features, CType(Nothing, String), CType(Nothing, System.Drawing.Icon))
        End Sub

        Public Sub New(ByVal features As ProgressFeaturesFlags, ByVal action As String)
            Me.New(features, action, CType(Nothing, System.Drawing.Icon))
        End Sub

        Public Sub New(ByVal features As ProgressFeaturesFlags, ByVal smallIcon As System.Drawing.Icon)
            Me.New(features, CType(Nothing, String), smallIcon)
        End Sub

        Public Sub New(ByVal features As ProgressFeaturesFlags, ByVal action As String, ByVal smallIcon As System.Drawing.Icon)
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
            Me.mTasks.Add(New ProgressTask(action, Me))

            Me.mFeatures = features
            If ((Not action Is Nothing) AndAlso (action.Length > 0)) Then
                Me.Text = action
            End If
            If Not smallIcon Is Nothing Then
                Me.Icon = smallIcon
            End If

            ' mBorderSize is the vertical gap between the task panel and the close button, and it
            ' is reused as the spacing between stacked controls. Both values are measured again on
            ' load.
            Me.mBorderSize = Me.CloseButton.Top - Me.TaskPanel.Bottom
            Me.mPanelWidth = Me.TaskPanel.Width
        End Sub

#End Region

#Region " Public Properties "

        Public ReadOnly Property Features() As ProgressFeaturesFlags
            Get
                Return Me.mFeatures
            End Get
        End Property

        Public ReadOnly Property Tasks() As Integer
            Get
                Return Me.mTasks.Count
            End Get
        End Property

        ''' <summary>
        ''' Index 0 is the task created by the constructor; an index outside 0 to Tasks - 1 makes
        ''' the ArrayList throw ArgumentOutOfRangeException.
        ''' </summary>
        Default Public ReadOnly Property [Task](ByVal index As Integer) As ProgressTask
            Get
                Return CType(Me.mTasks.Item(index), ProgressTask)
            End Get
        End Property

#End Region

#Region " Public Methods "

        Public Function AddTask(ByVal name As String, ByVal showStatus As Boolean) _
         As ProgressTask

            Me.SuspendLayout()

            Try
                ' New panels go under the last task. A last task always exists, because the
                ' constructor adds one and RemoveTask keeps at least one.
                Dim rLastTask As ProgressTask = Me.Task(Me.mTasks.Count - 1)

                Dim rPanel As New System.Windows.Forms.Panel
                ' Height starts at 0 and grows by each control plus the gap. With an 8-pixel gap,
                ' a 13-pixel label and a 23-pixel bar, it ends at 52.
                rPanel.Size = New System.Drawing.Size(Me.mPanelWidth, 0)
                rPanel.Location = New System.Drawing.Point( _
                                                        rLastTask.Panel.Left, _
                                                        rLastTask.Panel.Bottom + Me.mBorderSize _
                                                        )
                Me.Controls.Add(rPanel)

                Dim rLabel As System.Windows.Forms.Label
                ' Without showStatus, rLabel stays Nothing and the bar sits at the top of the
                ' panel.
                If showStatus Then
                    rLabel = New System.Windows.Forms.Label
                    rLabel.Size = Me.StatusLabel.Size
                    rLabel.Location = New System.Drawing.Point(0, 0)
                    rLabel.Text = name
                    rPanel.Controls.Add(rLabel)
                    rPanel.Height += (rLabel.Height + Me.mBorderSize)
                End If

                Dim rProgressBar As New System.Windows.Forms.ProgressBar
                rProgressBar.Size = Me.ProgressBar.Size
                rProgressBar.Location = New System.Drawing.Point( _
                                                        0, _
                                                        rPanel.Height _
                                                        )
                rProgressBar.Step = 1
                rPanel.Controls.Add(rProgressBar)
                rPanel.Height += (rProgressBar.Height + Me.mBorderSize)

                ' The panel's bottom minus the last task's bottom equals the gap plus the panel
                ' height, 60 in the example above, and that is how far the button and the form's
                ' bottom move.
                Dim rDiff As Integer = rPanel.Bottom - rLastTask.Panel.Bottom
                Me.CloseButton.Top += rDiff
                Me.Height += rDiff

                Dim rTask As New ProgressTask(name, Me, rPanel, rProgressBar, rLabel)
                Me.mTasks.Add(rTask)
                Return rTask
            Finally
                Me.ResumeLayout()
                Me.Refresh()
            End Try

        End Function

        Public Sub RemoveTask(ByVal task As ProgressTask)

            Dim nIndex As Integer = Me.mTasks.IndexOf(task)
            ' Unknown tasks are ignored, and the last remaining task is never removed.
            If (mTasks.Count > 1) AndAlso (nIndex >= 0) Then
                Me.SuspendLayout()
                Try
                    Me.mTasks.RemoveAt(nIndex)

                    Dim nHeight As Integer = task.Panel.Height + Me.mBorderSize
                    Me.Controls.Remove(task.Panel)
                    task.Panel.Dispose()

                    Dim rPanel As Panel
                    ' After RemoveAt, nIndex already names the task that followed the removed one,
                    ' so only the tasks below it move up by its height plus the gap.
                    For nCurTask As Integer = nIndex To Me.mTasks.Count - 1
                        rPanel = Me.Task(nCurTask).Panel
                        rPanel.Top -= nHeight
                    Next

                    Me.CloseButton.Top -= nHeight
                    Me.Height -= nHeight
                Finally
                    Me.ResumeLayout()
                    Me.Refresh()
                End Try
            End If

        End Sub

        Public Function FindTask(ByVal name As String) As ProgressTask

            For Each rTask As ProgressTask In Me.mTasks
                ' The first match wins, and Nothing means no task has that name.
                If rTask.Name = name Then
                    Return rTask
                End If
            Next

            Return Nothing

        End Function

        Public Overloads Sub Show(ByVal status As String)

            ' Sets the status of whatever task is at index 0 before showing the form.
            Me.Task(0).Status = status
            Me.Show()

        End Sub

#End Region

#Region " Event Handlers "

        Private Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs) _
         Handles MyBase.Load

            Try
                Application.DoEvents()

                ' AddTask calls made after load use these values; calls made earlier used the
                ' values measured in the constructor.
                Me.mBorderSize = Me.CloseButton.Top - Me.TaskPanel.Bottom
                Me.mPanelWidth = Me.TaskPanel.Width

                If ((Me.mFeatures And ProgressFeaturesFlags.Status) = 0) Then
                    ' The gap between the label top and the bar top is taken off the panel, the
                    ' button and the form. Tops of 8 and 28 would raise everything by 20 pixels.
                    Dim nDiff As Integer = Me.ProgressBar.Top - Me.StatusLabel.Top
                    Me.StatusLabel.Visible = False
                    Me.ProgressBar.Top = Me.StatusLabel.Top
                    Me.TaskPanel.Height -= nDiff
                    Me.CloseButton.Top -= nDiff
                    Me.Height -= nDiff
                End If

                If ((Me.mFeatures And ProgressFeaturesFlags.Cancel) = 0) Then
                    Me.CloseButton.Visible = False
                    Me.CloseButton.Enabled = False
                    ' Only the button's own height is taken off the form, not the gap above it.
                    Me.Height -= Me.CloseButton.Height
                End If
            Catch ex As Exception
                Display(ex)
            End Try
        End Sub

        Private Sub OnFormActivated(ByVal sender As Object, ByVal e As EventArgs) _
         Handles MyBase.Activated

            Try
                Me.Refresh()
            Catch ex As Exception
                Display(ex)
            End Try

        End Sub

        Private Sub OnCancel(ByVal sender As Object, ByVal e As EventArgs) _
         Handles CloseButton.Click

            Try
                ' Disabling the button stops repeated clicks. Setting DialogResult closes the form
                ' when it was shown with ShowDialog, while a form shown with Show stays open.
                Me.CloseButton.Enabled = False
                Me.DialogResult = DialogResult.Cancel
            Catch ex As Exception
                Display(ex)
            End Try

        End Sub

#End Region

#Region " Data "

        Private mFeatures As ProgressFeaturesFlags

        ''' <summary>
        ''' Holds ProgressTask items in display order, top first.
        ''' </summary>
        Private mTasks As New System.Collections.ArrayList

        Private mBorderSize As Integer
        Private mPanelWidth As Integer
#End Region

    End Class
End Namespace
