Namespace Progress
    Partial Class ProgressForm
        Inherits System.Windows.Forms.Form

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Friend WithEvents TaskPanel As System.Windows.Forms.Panel
        Friend WithEvents StatusLabel As System.Windows.Forms.Label
        Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
        Friend WithEvents CloseButton As System.Windows.Forms.Button

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.CloseButton = New System.Windows.Forms.Button
            Me.TaskPanel = New System.Windows.Forms.Panel
            Me.ProgressBar = New System.Windows.Forms.ProgressBar
            Me.StatusLabel = New System.Windows.Forms.Label
            Me.TaskPanel.SuspendLayout()
            Me.SuspendLayout()
            '
            'CloseButton
            '
            Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.CloseButton.Location = New System.Drawing.Point(152, 56)
            Me.CloseButton.Name = "CloseButton"
            Me.CloseButton.Size = New System.Drawing.Size(104, 24)
            Me.CloseButton.TabIndex = 0
            Me.CloseButton.Text = "&Cancel"
            '
            'TaskPanel
            '
            Me.TaskPanel.Controls.Add(Me.ProgressBar)
            Me.TaskPanel.Controls.Add(Me.StatusLabel)
            Me.TaskPanel.Location = New System.Drawing.Point(8, 8)
            Me.TaskPanel.Name = "TaskPanel"
            Me.TaskPanel.Size = New System.Drawing.Size(392, 40)
            Me.TaskPanel.TabIndex = 3
            '
            'ProgressBar
            '
            Me.ProgressBar.Location = New System.Drawing.Point(0, 24)
            Me.ProgressBar.Name = "ProgressBar"
            Me.ProgressBar.Size = New System.Drawing.Size(392, 16)
            Me.ProgressBar.Step = 1
            Me.ProgressBar.TabIndex = 3
            Me.ProgressBar.TabStop = False
            '
            'StatusLabel
            '
            Me.StatusLabel.Location = New System.Drawing.Point(0, 0)
            Me.StatusLabel.Name = "StatusLabel"
            Me.StatusLabel.Size = New System.Drawing.Size(392, 16)
            Me.StatusLabel.TabIndex = 4
            '
            'ProgressForm
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.CancelButton = Me.CloseButton
            Me.ClientSize = New System.Drawing.Size(408, 87)
            Me.ControlBox = False
            Me.Controls.Add(Me.CloseButton)
            Me.Controls.Add(Me.TaskPanel)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "ProgressForm"
            Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Progress..."
            Me.TaskPanel.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
