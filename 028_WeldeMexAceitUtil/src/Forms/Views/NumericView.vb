' Shows a NumericUpDownEx for a captioned decimal field with a given increment, number of decimal
' places, limits and optional fixed width. The limits live in mLimits, so they can be set before
' Render and are passed in when the control is built; afterwards Minimum and Maximum keep field
' and control in step. The control starts with blank text, and AutoConstrain decides whether Value
' clamps input into range or passes it through. Every value change calls ViewChange.
Imports System.Windows.Forms

Namespace Forms.Views
  Public Class NumericView
    Inherits View

  #Region "Data"
    Private mUpDown As NumericUpDownEx
    Private mIncrement As Decimal
    ''' <summary>
    ''' Kept after Render as well, and the Minimum and Maximum setters keep it equal to the
    ''' control's range.
    ''' </summary>
    Private mLimits As View.MinMax
    Private mDecimalPlaces As Int32
    ''' <summary>
    ''' A value of 0 or less selects the right-justified layout in Render.
    ''' </summary>
    Private mWidth As Int32
    Private mAutoConstrain As Boolean = False
  #End Region

  #Region "Construction"
    Public Sub New(ByVal caption As String, ByVal decimalPlaces As Int32, ByVal increment As Decimal, _
    Optional ByVal minimum As Decimal = Decimal.MinValue, Optional ByVal maximum As Decimal = Decimal.MaxValue, _
    Optional ByVal width As Int32 = 0, Optional ByVal autoConstrain As Boolean = False)
      MyBase.New(caption)
      Me.mIncrement = increment
      Me.mLimits.Min = minimum
      Me.mLimits.Max = maximum
      Me.mDecimalPlaces = decimalPlaces
      Me.mWidth = width
      Me.mAutoConstrain = autoConstrain
    End Sub
  #End Region

  #Region "Methods"
    Public Overloads Property Text() As String
      Get
        If Me.mUpDown IsNot Nothing Then Return Me.mUpDown.Text
      End Get
      Set(ByVal value As String)
        If Me.mUpDown IsNot Nothing Then Me.mUpDown.Text = value
      End Set
    End Property

    Public Overloads Property Value() As Decimal
      Get
        If Me.mUpDown IsNot Nothing Then Return Me.mUpDown.Value
      End Get
      Set(ByVal value As Decimal)
        If Me.mUpDown IsNot Nothing Then
          'don't set the value when it's 0 but minimum is > 0, instead set text to an empty string
          If value = 0 AndAlso Me.mUpDown.Minimum > 0 Then
            Me.mUpDown.ResetText()
          Else
            If Me.mAutoConstrain Then
              ' Clamps into the control's current range. Example: with a range of 1 to 10, a value
              ' of 15 sets 10; without AutoConstrain the value goes to the control unchanged.
              Me.mUpDown.Value = Math.LimitRange(value, Me.mUpDown.Minimum, Me.mUpDown.Maximum)
            Else
              Me.mUpDown.Value = value
            End If
          End If
        End If
      End Set
    End Property

    Public Overrides Property Enabled() As Boolean
      Get
        Return MyBase.Enabled
      End Get
      Set(value As Boolean)
        MyBase.Enabled = value
        If Me.Container IsNot Nothing Then
          Me.Container.Enabled = value
          Dim cntrl As Control
          ' Unlike the other views, every child control of the container is switched too, not only
          ' the container.
          For Each cntrl In Me.Container.Controls
            cntrl.Enabled = value
          Next
        End If
      End Set
    End Property

    Public Property AutoConstrain() As Boolean
      Get
        Return mAutoConstrain
      End Get
      Set(value As Boolean)
        mAutoConstrain = value
      End Set
    End Property

    Public Overloads Property Minimum() As Decimal
      Get
        If Me.mUpDown IsNot Nothing Then Return Me.mUpDown.Minimum
        Return Me.mLimits.Min
      End Get
      Set(ByVal value As Decimal)
        Me.mLimits.Min = value
        ' The stored limit and the live control are updated together, so Minimum reads the same
        ' before and after Render.
        If Me.mUpDown IsNot Nothing Then Me.mUpDown.Minimum = value
      End Set
    End Property

    Public Overloads Property Maximum() As Decimal
      Get
        If Me.mUpDown IsNot Nothing Then Return Me.mUpDown.Maximum
        Return Me.mLimits.Max
      End Get
      Set(ByVal value As Decimal)
        Me.mLimits.Max = value
        If Me.mUpDown IsNot Nothing Then Me.mUpDown.Maximum = value
      End Set
    End Property

    Public Overloads Overrides Function GetMinimumSize() As System.Drawing.Size
      Return New System.Drawing.Size(Me.StandardWidth, View.TEXTBOX_HEIGHT + View.DefaultBottomPadding)
    End Function

    Public Overrides Sub Render(ByVal container As IViewContainer)
      MyBase.Render(container)
      If Me.mWidth > 0 Then
        'Left justified
        Me.mUpDown = Me.CreateNumericUpDown(Me.mLimits, Me.WorkingArea.Top, Me.WorkingArea.Left, Me.mWidth)
        ' Clearing the Right anchor stops the fixed width from stretching when the container
        ' resizes.
        Me.mUpDown.Anchor = Me.mUpDown.Anchor And Not AnchorStyles.Right
      Else
        'Right justified
        Me.mUpDown = Me.CreateNumericUpDown(Me.mLimits)
      End If

      Me.mUpDown.Increment = Me.mIncrement
      Me.mUpDown.DecimalPlaces = Me.mDecimalPlaces
      ' Clears the text so the field starts empty instead of showing a number.
      Me.mUpDown.ResetText()

      AddHandler Me.mUpDown.ValueChanged, AddressOf Me.OnValueChanged

      ' Re-applied now that the container and its controls exist.
      Me.Enabled = Me.Enabled
    End Sub

    Private Sub OnValueChanged(ByVal sender As Object, ByVal e As EventArgs)
      Try
        Me.ViewChange()
      Catch ex As Exception
        Exceptions.Exception.Display(ex)
      End Try
    End Sub
  #End Region 'Methods

  End Class
End Namespace
