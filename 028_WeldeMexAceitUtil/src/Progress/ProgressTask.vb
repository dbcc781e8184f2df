Namespace Progress

    Public Class ProgressTask
        Private mName As String
        Private mParent As ProgressForm
        Private mPanel As Panel
        Private mProgressBar As ProgressBar
        Private mStatusLabel As Label

        ''' <summary>
        ''' mValue is a Double so that fractional increments from Steps accumulate across calls to
        ''' Step; the bar only shows the whole-number part. mSteps of -1 means no step count is set.
        ''' An mIncrement of NaN makes Step do nothing.
        ''' </summary>
        Private mTarget As Integer
        Private mSteps As Integer = -1
        Private mIncrement As Double = Double.NaN
        Private mValue As Double = Double.NaN

#Region " -- Constructors & Startup --------------------------------------------------------------"

        ''' <summary>
        ''' Takes the panel, bar and label from parent, so parent must not be Nothing here.
        ''' </summary>
        Friend Sub New(ByVal name As String, ByVal parent As ProgressForm)
            Me.New(name, parent, parent.TaskPanel, parent.ProgressBar, parent.StatusLabel)
        End Sub 'New

        ''' <summary>
        ''' statusLabel may be Nothing; Status then reads Nothing and ignores writes. The task
        ''' starts at the bar's current value with its Maximum as target, and each Step adds 1.
        ''' </summary>
        Friend Sub New(ByVal name As String, ByVal parent As ProgressForm, ByVal panel As Panel, ByVal progressBar As ProgressBar, ByVal statusLabel As Label)
            Me.mParent = parent
            If panel Is Nothing Then
                Throw New ArgumentNullException("panel")
            End If
            If progressBar Is Nothing Then
                Throw New ArgumentNullException("progressBar")
            End If
            Me.mName = name
            Me.mPanel = panel
            Me.mProgressBar = progressBar
            Me.mStatusLabel = statusLabel
            Me.mValue = Me.mProgressBar.Value
            Me.mTarget = Me.mProgressBar.Maximum
            Me.mIncrement = 1
        End Sub 'New

#End Region

#Region " -- Members -----------------------------------------------------------------------------"

        Public ReadOnly Property Name() As String
            Get
                Return Me.mName
            End Get
        End Property

        Public ReadOnly Property Parent() As ProgressForm
            Get
                Return Me.mParent
            End Get
        End Property

        Public Property Value() As Integer
            Get
                Return Me.mProgressBar.Value
            End Get
            Set(ByVal value As Integer)
                ' mValue is kept in step with the bar so later Step calls continue from here.
                ' DoEvents lets the form repaint while a long loop keeps the UI thread busy.
                Me.mValue = value
                Me.mProgressBar.Value = value
                Application.DoEvents()
            End Set
        End Property

        Public Property Target() As Integer
            Get
                Return Me.mTarget
            End Get
            Set(ByVal value As Integer)
                ' A new target clears any step count. Step then adds 1 only while the target is
                ' above the current value; otherwise Step is disabled.
                Me.mSteps = -1
                Me.mTarget = value
                Me.mProgressBar.Maximum = value
                If Me.mTarget > Me.mValue Then
                    Me.mIncrement = 1
                Else
                    Me.mIncrement = Double.NaN
                End If
            End Set
        End Property

        Public Property Steps() As Integer
            Get
                Return Me.mSteps
            End Get
            Set(ByVal value As Integer)
                ' Spreads the remaining distance over the given number of steps. For example,
                ' target 100, value 20 and 40 steps gives an increment of 2. Zero or negative
                ' steps jump the bar straight to the target. Nothing changes while the target is 0
                ' or less.
                Me.mSteps = value
                If Me.mTarget > 0 Then
                    If Me.mSteps > 0 Then
                        Me.mIncrement = (Me.mTarget - Me.mValue) / Me.mSteps
                    Else
                        Me.mIncrement = 0
                        Me.mValue = Me.mTarget
                        Me.mProgressBar.Value = Me.Target
                    End If
                End If
            End Set
        End Property

        Public Property Status() As String
            Get
                If Me.mStatusLabel IsNot Nothing Then
                    Return Me.mStatusLabel.Text
                End If
                Return Nothing
            End Get
            Set(ByVal value As String)
                If Me.mStatusLabel IsNot Nothing Then
                    Me.mStatusLabel.Text = value
                    ' Refreshing the panel makes the new text appear at once, even when no message
                    ' loop runs between updates.
                    Me.mPanel.Refresh()
                End If
            End Set
        End Property

        Friend ReadOnly Property Panel() As Panel
            Get
                Return Me.mPanel
            End Get
        End Property

        Friend ReadOnly Property ProgressBar() As ProgressBar
            Get
                Return Me.mProgressBar
            End Get
        End Property

        Friend ReadOnly Property StatusLabel() As Label
            Get
                Return Me.mStatusLabel
            End Get
        End Property

        Public Sub [Step]()
            If Not Double.IsNaN(Me.mIncrement) Then
                ' Clamped to the bar's Maximum, so 99.5 + 2 with a maximum of 100 stops at 100.
                Me.mValue = Math.Min(Me.mValue + Me.mIncrement, Me.mProgressBar.Maximum)
                Me.mProgressBar.Value = CInt(Me.mValue)
                Application.DoEvents()
            End If
        End Sub

#End Region

    End Class

End Namespace 'WeldeMex.Aceit.Util.Progress
