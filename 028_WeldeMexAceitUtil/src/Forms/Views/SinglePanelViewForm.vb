Imports System.Drawing

Namespace Forms.Views
    Public Class SinglePanelViewForm

#Region " Construction "

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call

        End Sub

        Public Sub New( _
         ByVal caption As String, ByVal id As String, ByVal helpKeyword As String, _
         ByVal smallIcon As Icon)

            MyBase.New(caption, id, helpKeyword, smallIcon)

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            ' Only this constructor registers the panel and sets ClientContainer; the
            ' parameterless one does neither.
            Me.RegisterContainer(Me.ViewContainerPanel)

            Me.ClientContainer = Me.ViewContainerPanel

        End Sub

#End Region

#Region " Event Handlers "

        Private Sub OnFormVisible(ByVal sender As Object, ByVal e As EventArgs) _
         Handles MyBase.VisibleChanged

            ' Every view is activated and refreshed each time the form is shown. Hiding the form
            ' leaves them active.
            If (Me.Visible = True) Then
                For Each rView As View In Me.ViewContainerPanel.Views
                    rView.IsActive = True
                    rView.Refresh()
                Next
            End If

        End Sub

#End Region

    End Class
End Namespace
