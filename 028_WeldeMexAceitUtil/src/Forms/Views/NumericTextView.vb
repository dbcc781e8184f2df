' Wraps a NumericTextBox as a view for entering numbers as text. Limits given before Render are
' kept as Doubles in mMinimum and mMaximum and copied to the box once Render creates it; after
' that, Minimum and Maximum read and write the box directly, converting between Double and
' Decimal. Before Render, Text and Value return their defaults and their setters do nothing. Each
' text change calls ViewChange.
Imports System.Windows.Forms

Namespace Forms.Views
  Public Class NumericTextView
    Inherits View

  #Region "Data"
    Private mTextBox As NumericTextBox
    Private mMinimum As Double
    Private mMaximum As Double
  #End Region

  #Region "Construction"
    Public Sub New(ByVal caption As String, Optional ByVal minimum As Decimal = Decimal.MinValue, _
    Optional ByVal maximum As Decimal = Decimal.MaxValue)
      MyBase.New(caption)
      Me.mMinimum = minimum
      Me.mMaximum = maximum
    End Sub
  #End Region

  #Region "Methods"
    Public Overloads Property Text() As String
      Get
        If Me.mTextBox IsNot Nothing Then Return Me.mTextBox.Text
      End Get
      Set(ByVal value As String)
        If Me.mTextBox IsNot Nothing Then Me.mTextBox.Text = value
      End Set
    End Property

    Public Overloads Property Value() As Double
      Get
        ' Parses the box's current text on every read, and the setter writes the number back as
        ' text, so no number is cached.
        If Me.mTextBox IsNot Nothing Then Return Convert.ToDouble(Me.mTextBox.Text)
      End Get
      Set(ByVal value As Double)
        If Me.mTextBox IsNot Nothing Then Me.mTextBox.Text = Convert.ToString(value)
      End Set
    End Property

    Public Overloads Property Minimum() As Double
      Get
        ' The stored field answers only until Render; afterwards the box's own limit is the one in
        ' force.
        If Me.mTextBox Is Nothing Then
          Return mMinimum
        Else
          Return CDbl(Me.mTextBox.Minimum)
        End If
      End Get
      Set(ByVal value As Double)
        If Me.mTextBox Is Nothing Then
          mMinimum = value
        Else
          Me.mTextBox.Minimum = CDec(value)
        End If
      End Set
    End Property

    Public Overloads Property Maximum() As Double
      Get
        If Me.mTextBox Is Nothing Then
          Return mMaximum
        Else
          Return CDbl(Me.mTextBox.Maximum)
        End If
      End Get
      Set(ByVal value As Double)
        If Me.mTextBox Is Nothing Then
          mMaximum = value
        Else
          Me.mTextBox.Maximum = CDec(value)
        End If
      End Set
    End Property

    Public Overrides Property Enabled() As Boolean
      Get
        Return MyBase.Enabled
      End Get
      Set(value As Boolean)
        MyBase.Enabled = value
        If Me.Container IsNot Nothing Then Me.Container.Enabled = value
      End Set
    End Property

    Public Overrides Function GetMinimumSize() As System.Drawing.Size
      Return New System.Drawing.Size(Me.StandardWidth, View.TEXTBOX_HEIGHT + View.DefaultBottomPadding)
    End Function

    Public Overrides Sub Render(ByVal container As IViewContainer)
      MyBase.Render(container)
      Me.mTextBox = Me.CreateNumericTextBox()

      AddHandler Me.mTextBox.TextChanged, AddressOf Me.OnTextChanged

      ' Enabled is re-applied first so the new container gets the state, and then the stored
      ' limits go to the box.
      Me.Enabled = Me.Enabled
      Me.mTextBox.Minimum = CDec(Me.mMinimum)
      Me.mTextBox.Maximum = CDec(Me.mMaximum)
    End Sub

    Private Sub OnTextChanged(ByVal sender As Object, ByVal e As EventArgs)
      Try
        ' Errors from ViewChange are displayed instead of leaving the event handler.
        Me.ViewChange()
      Catch ex As Exception
        Exceptions.Exception.Display(ex)
      End Try
    End Sub
  #End Region

  End Class
End Namespace
