Namespace Exceptions
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorLogForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents LogView As System.Windows.Forms.ListView
    Friend WithEvents DetailsButton As System.Windows.Forms.Button
    Friend WithEvents ContinueButton As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.LogView = New System.Windows.Forms.ListView()
        Me.DetailsButton = New System.Windows.Forms.Button()
        Me.ContinueButton = New System.Windows.Forms.Button()
        Me.BlurbLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Location = New System.Drawing.Point(258, 246)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(104, 24)
        Me.CloseButton.TabIndex = 1
        Me.CloseButton.Text = "&Close"
        '
        'LogView
        '
        Me.LogView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LogView.FullRowSelect = True
        Me.LogView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.LogView.HideSelection = False
        Me.LogView.Location = New System.Drawing.Point(8, 12)
        Me.LogView.Name = "LogView"
        Me.LogView.Size = New System.Drawing.Size(464, 228)
        Me.LogView.TabIndex = 2
        Me.LogView.UseCompatibleStateImageBehavior = False
        Me.LogView.View = System.Windows.Forms.View.Details
        '
        'DetailsButton
        '
        Me.DetailsButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.DetailsButton.Enabled = False
        Me.DetailsButton.Location = New System.Drawing.Point(368, 246)
        Me.DetailsButton.Name = "DetailsButton"
        Me.DetailsButton.Size = New System.Drawing.Size(104, 24)
        Me.DetailsButton.TabIndex = 1
        Me.DetailsButton.Text = "&Details"
        '
        'ContinueButton
        '
        Me.ContinueButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.ContinueButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ContinueButton.Enabled = False
        Me.ContinueButton.Location = New System.Drawing.Point(148, 246)
        Me.ContinueButton.Name = "ContinueButton"
        Me.ContinueButton.Size = New System.Drawing.Size(104, 24)
        Me.ContinueButton.TabIndex = 1
        Me.ContinueButton.Text = "&Continue"
        Me.ContinueButton.Visible = False
        '
        'BlurbLabel
        '
        Me.BlurbLabel.Location = New System.Drawing.Point(5, 9)
        Me.BlurbLabel.Name = "BlurbLabel"
        Me.BlurbLabel.Size = New System.Drawing.Size(467, 44)
        Me.BlurbLabel.TabIndex = 3
        Me.BlurbLabel.Text = "<blurb>"
        Me.BlurbLabel.Visible = False
        '
        'ErrorLogForm
        '
        Me.AcceptButton = Me.CloseButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(480, 277)
        Me.Controls.Add(Me.BlurbLabel)
        Me.Controls.Add(Me.LogView)
        Me.Controls.Add(Me.ContinueButton)
        Me.Controls.Add(Me.DetailsButton)
        Me.Controls.Add(Me.CloseButton)
        Me.MinimizeBox = False
        Me.Name = "ErrorLogForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Error Log"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BlurbLabel As System.Windows.Forms.Label
End Class
End Namespace
