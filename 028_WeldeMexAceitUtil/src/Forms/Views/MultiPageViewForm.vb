' Hosts views on tab pages, with one ViewContainerPage per page, and keeps only the selected
' page's views active. The two non-designer constructors make the tab control the client container
' and insert a plain placeholder page. The load handler removes that placeholder and selects
' StartTabIndex. After that, each selection change, and each time the form becomes visible,
' deactivates the views on the other container pages and activates and refreshes those on the
' selected page. Page resizes can grow the tab control but never shrink it.
Imports System.Drawing

Imports WeldeMex.Aceit.Util.Exceptions.Exception

Namespace Forms.Views
    Public Class MultiPageViewForm

#Region " Construction "

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call

        End Sub

        Protected Sub New(ByVal id As String, ByVal helpKeyword As String)
            MyBase.New(id, helpKeyword)

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            ClientContainer = Me.TabContainer

            FixTabs()
        End Sub

        Public Sub New( _
         ByVal caption As String, ByVal id As String, ByVal helpKeyword As String, _
         ByVal smallIcon As Icon)

            MyBase.New(caption, id, helpKeyword, smallIcon)

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            ClientContainer = Me.TabContainer

            FixTabs()
        End Sub

#End Region

#Region " Private Interface "

        ''' <summary>
        ''' Plain placeholder page added by FixTabs and removed on the first load. It is Nothing
        ''' afterwards, so later loads skip the removal.
        ''' </summary>
        Private mFakeTab As TabPage
        ''' <summary>
        ''' Zero-based index of the page to select at load; an index outside the real pages falls
        ''' back to page 0.
        ''' </summary>
        Private mStartTabIndex As Integer = 0

#End Region

#Region " Public Interface "

        Public Property StartTabIndex() As Integer
            Get
                Return mStartTabIndex
            End Get
            Set(ByVal Value As Integer)
                mStartTabIndex = Value
            End Set
        End Property

        Public Function AddPage(ByVal text As String, ByVal ParamArray views() As View) _
         As ViewContainerPage

            Dim rClient As Rectangle = Me.TabContainer.ClientRectangle

            Dim rPage As New ViewContainerPage(text)
            ' Pages are inset 4 pixels from each side and 22 pixels from the top of the tab
            ' control's client area, which leaves room for the tab strip. A 400 by 300 client area
            ' gives a page at (4, 22) sized 392 by 274.
            rPage.Location = New Point(rClient.X + 4, rClient.Y + 22)
            rPage.Size = New Size(rClient.Width - 8, rClient.Height - 26)
            ' The resize handler widens or heightens the tab control so that the same inset stays
            ' around the page.
            AddHandler rPage.Resize, AddressOf OnPageResize

            Me.RegisterContainer(rPage)

            Me.TabContainer.Controls.Add(rPage)
            rPage.Views.AddRange(views)

            Return rPage
        End Function

        Public Sub AddGroups(ByVal viewGroups As ViewGroupCollection)
            For Each rGroup As ViewGroup In viewGroups
                ' Groups with no views get no page, and a group's name becomes its page's tab
                ' text.
                If rGroup.Views.Count > 0 Then
                    With Me.AddPage(rGroup.Name)
                        .Views.AddRange(rGroup.Views)
                    End With
                End If
            Next
        End Sub

#End Region

#Region " Event Handlers "

        Private Shadows Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs) _
         Handles MyBase.Load

            Try
                If Not mFakeTab Is Nothing Then
                    Me.TabContainer.TabPages.Remove(mFakeTab)
                    ' The placeholder is removed before this check, so TabCount counts only real
                    ' pages. With three pages, a StartTabIndex of 5 or -1 selects page 0.
                    If (mStartTabIndex >= 0) AndAlso (mStartTabIndex < Me.TabContainer.TabCount) Then
                        Me.TabContainer.SelectedIndex = mStartTabIndex
                    Else
                        Me.TabContainer.SelectedIndex = 0
                    End If
                    mFakeTab = Nothing
                End If
            Catch ex As Exception
                Display(ex)
            End Try

        End Sub

        Private Sub OnPageResize(ByVal sender As Object, ByVal e As EventArgs)

            If (TypeOf sender Is ViewContainerPage) Then
                Dim rPage As ViewContainerPage = CType(sender, ViewContainerPage)

                ' Applies AddPage's inset in reverse: the control only grows, to the page height
                ' plus 26 and the page width plus 8.
                If (Me.TabContainer.Height < rPage.Height + 26) Then
                    Me.TabContainer.Height = rPage.Height + 26
                End If
                If (Me.TabContainer.Width < rPage.Width + 8) Then
                    Me.TabContainer.Width = rPage.Width + 8
                End If
            End If

        End Sub

        Private Sub OnTabPageChanged(ByVal sender As Object, ByVal e As EventArgs) _
         Handles TabContainer.SelectedIndexChanged

            If (sender Is Me.TabContainer) Then
                If (Me.TabContainer.TabPages.Count > 0) Then
                    ' While a plain TabPage such as the placeholder is selected, no view is
                    ' activated or deactivated.
                    If (TypeOf Me.TabContainer.SelectedTab Is ViewContainerPage) Then
                        For Each rNewTab As TabPage In Me.TabContainer.TabPages
                            If (TypeOf rNewTab Is ViewContainerPage) AndAlso _
                             (Not rNewTab Is Me.TabContainer.SelectedTab) Then
                                Dim rContainerPage As ViewContainerPage = _
                                 CType(rNewTab, ViewContainerPage)
                                For Each rView As View In rContainerPage.Views
                                    rView.IsActive = False
                                Next
                            End If
                        Next

                        Dim rNewPage As ViewContainerPage = _
                         CType(Me.TabContainer.SelectedTab, ViewContainerPage)
                        For Each rView As View In rNewPage.Views
                            rView.IsActive = True
                            rView.Refresh()
                        Next
                    End If
                End If
            End If

        End Sub

        Private Sub OnFormVisible(ByVal sender As Object, ByVal e As EventArgs) _
         Handles MyBase.VisibleChanged

            If (Me.Visible = True) Then
                ' Re-applies activation for the current page each time the form becomes visible;
                ' the handler acts only when the tab control is passed as sender.
                Me.OnTabPageChanged(Me.TabContainer, Nothing)
            End If

        End Sub

#End Region

#Region " Implementation "

        Private Sub FixTabs()
            ' Gives the tab control a selected page before any real page exists; OnFormLoad later
            ' removes it and sets the real selection.
            Me.mFakeTab = New TabPage
            Me.TabContainer.TabPages.Add(mFakeTab)
            Me.TabContainer.SelectedIndex = mFakeTab.TabIndex
        End Sub

#End Region

    End Class
End Namespace
