Namespace Forms
    ''' <summary>
    ''' A window that shows one display control (such as GridForm's grid) filling its DisplayPanel,
    ''' with the Footer line below it. Given an id, the window's place and size are kept in the
    ''' application's options, as ViewFormBase does.
    ''' </summary>
    Public Class DisplayForm
        Inherits Form

        Protected Friend WithEvents DisplayPanel As New Panel
        Private ReadOnly mFooterLabel As New Label
        Private ReadOnly mId As String

        Public Sub New(ByVal caption As String, ByVal icon As Icon)
            Me.New(String.Empty, caption, icon)
        End Sub

        Public Sub New(ByVal size As Size, ByVal caption As String, ByVal icon As Icon)
            Me.New(String.Empty, caption, icon)
            Me.Size = size
        End Sub

        Public Sub New(ByVal id As String, ByVal caption As String, ByVal icon As Icon)
            mId = id
            Me.Text = caption
            If icon IsNot Nothing Then Me.Icon = icon
            Me.ClientSize = New Size(480, 320)
            Me.StartPosition = FormStartPosition.CenterScreen
            DisplayPanel.Dock = DockStyle.Fill
            mFooterLabel.Dock = DockStyle.Bottom
            mFooterLabel.Visible = False
            Me.Controls.Add(DisplayPanel)
            Me.Controls.Add(mFooterLabel)
        End Sub

        ''' <summary>The line shown below the display; none when empty.</summary>
        Public Overridable ReadOnly Property Footer() As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>Makes control the one display of the form, filling the panel.</summary>
        Protected Sub SetDisplayControl(ByVal control As Control)
            control.Dock = DockStyle.Fill
            If Not DisplayPanel.Controls.Contains(control) Then DisplayPanel.Controls.Add(control)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            mFooterLabel.Text = Footer
            mFooterLabel.Visible = Footer <> String.Empty
            If mId <> String.Empty Then Settings.FormOptions.Bind(Me, mId)
        End Sub
    End Class
End Namespace
