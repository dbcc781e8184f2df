Namespace Forms.Wizard
    Partial Class WizardForm
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Protected Friend WithEvents WizardPanel As System.Windows.Forms.Panel
        Friend WithEvents BackButton As System.Windows.Forms.Button
        Friend WithEvents NextButton As System.Windows.Forms.Button
        Friend WithEvents FinishButton As System.Windows.Forms.Button
        Friend WithEvents CloseButton As System.Windows.Forms.Button
        Public WithEvents ToolTip As System.Windows.Forms.ToolTip
        Friend WithEvents ShowHelpButton As System.Windows.Forms.Button

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Me.WizardPanel = New System.Windows.Forms.Panel
            Me.BackButton = New System.Windows.Forms.Button
            Me.NextButton = New System.Windows.Forms.Button
            Me.FinishButton = New System.Windows.Forms.Button
            Me.CloseButton = New System.Windows.Forms.Button
            Me.ShowHelpButton = New System.Windows.Forms.Button
            Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
            Me.SuspendLayout()
            '
            'WizardPanel
            '
            Me.WizardPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.WizardPanel.Location = New System.Drawing.Point(8, 8)
            Me.WizardPanel.Name = "WizardPanel"
            Me.WizardPanel.Size = New System.Drawing.Size(392, 216)
            Me.WizardPanel.TabIndex = 0
            '
            'BackButton
            '
            Me.BackButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.BackButton.Enabled = False
            Me.BackButton.Location = New System.Drawing.Point(16, 232)
            Me.BackButton.Name = "BackButton"
            Me.BackButton.Size = New System.Drawing.Size(72, 24)
            Me.BackButton.TabIndex = 0
            Me.BackButton.Text = "<< &Back"
            Me.ToolTip.SetToolTip(Me.BackButton, "Go back to the previous step")
            '
            'NextButton
            '
            Me.NextButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.NextButton.Enabled = False
            Me.NextButton.Location = New System.Drawing.Point(88, 232)
            Me.NextButton.Name = "NextButton"
            Me.NextButton.Size = New System.Drawing.Size(72, 24)
            Me.NextButton.TabIndex = 1
            Me.NextButton.Text = "&Next >>"
            Me.ToolTip.SetToolTip(Me.NextButton, "Go to the next step")
            '
            'FinishButton
            '
            Me.FinishButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.FinishButton.Enabled = False
            Me.FinishButton.Location = New System.Drawing.Point(168, 232)
            Me.FinishButton.Name = "FinishButton"
            Me.FinishButton.Size = New System.Drawing.Size(72, 24)
            Me.FinishButton.TabIndex = 2
            Me.FinishButton.Text = "&Finish"
            '
            'CloseButton
            '
            Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.CloseButton.Location = New System.Drawing.Point(248, 232)
            Me.CloseButton.Name = "CloseButton"
            Me.CloseButton.Size = New System.Drawing.Size(72, 24)
            Me.CloseButton.TabIndex = 3
            Me.CloseButton.Text = "&Cancel"
            '
            'ShowHelpButton
            '
            Me.ShowHelpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.ShowHelpButton.Enabled = False
            Me.ShowHelpButton.Location = New System.Drawing.Point(328, 232)
            Me.ShowHelpButton.Name = "ShowHelpButton"
            Me.ShowHelpButton.Size = New System.Drawing.Size(72, 24)
            Me.ShowHelpButton.TabIndex = 4
            Me.ShowHelpButton.Text = "&Help"
            '
            'ToolTip
            '
            Me.ToolTip.AutoPopDelay = 60000
            Me.ToolTip.InitialDelay = 500
            Me.ToolTip.ReshowDelay = 100
            '
            'WizardForm
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.CancelButton = Me.CloseButton
            Me.ClientSize = New System.Drawing.Size(410, 263)
            Me.Controls.Add(Me.ShowHelpButton)
            Me.Controls.Add(Me.BackButton)
            Me.Controls.Add(Me.NextButton)
            Me.Controls.Add(Me.FinishButton)
            Me.Controls.Add(Me.CloseButton)
            Me.Controls.Add(Me.WizardPanel)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "WizardForm"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            Me.Text = "Wizard"
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
