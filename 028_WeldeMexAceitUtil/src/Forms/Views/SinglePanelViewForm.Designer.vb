Namespace Forms.Views
    Partial Class SinglePanelViewForm
        Inherits ViewFormBase

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Public WithEvents ViewContainerPanel As ViewContainerPanel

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
            Me.ViewContainerPanel = New ViewContainerPanel
            Me.SuspendLayout()
            '
            'ViewContainerPanel
            '
            Me.ViewContainerPanel.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
            Me.ViewContainerPanel.Location = New Point(8, 8)
            Me.ViewContainerPanel.Name = "ViewContainerPanel"
            Me.ViewContainerPanel.Size = New Size(376, 80)
            Me.ViewContainerPanel.TabIndex = 6
            Me.ViewContainerPanel.ToolTipProvider = Nothing
            '
            'SinglePanelViewForm
            '
            Me.AutoScaleBaseSize = New Size(5, 13)
            Me.Controls.Add(Me.ViewContainerPanel)
            Me.Name = "SinglePanelViewForm"
            Me.Controls.SetChildIndex(Me.ViewContainerPanel, 0)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
