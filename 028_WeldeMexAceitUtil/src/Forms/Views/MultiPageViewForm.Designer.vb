Namespace Forms.Views
    Partial Class MultiPageViewForm
        Inherits ViewFormBase

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Friend WithEvents TabContainer As TabControlEx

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
            Me.TabContainer = New TabControlEx
            Me.SuspendLayout()
            '
            'TabContainer
            '
            Me.TabContainer.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
            Me.TabContainer.Location = New Point(8, 8)
            Me.TabContainer.Name = "TabContainer"
            Me.TabContainer.SelectedIndex = 0
            Me.TabContainer.Size = New Size(376, 80)
            Me.TabContainer.TabIndex = 14
            '
            'MultiPageViewForm
            '
            Me.AutoScaleBaseSize = New Size(5, 13)
            Me.Controls.Add(Me.TabContainer)
            Me.Name = "MultiPageViewForm"
            Me.Controls.SetChildIndex(Me.TabContainer, 0)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
