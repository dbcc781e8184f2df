' Offers a captioned text box as a view. Render creates the box and hooks TextChanged to
' ViewChange. Before that, Text returns Nothing, its setter does nothing, CanFocus is False and
' SetFocus has no effect.
Imports System.Windows.Forms

Namespace Forms.Views
  Public Class TextView
    Inherits View

  #Region "Data"
    Private mTextBox As TextBox
  #End Region

  #Region "Construction"
    Public Sub New(ByVal caption As String)
      MyBase.New(caption)
    End Sub
  #End Region

  #Region "Methods"
    Public Overloads Property Text() As String
      Get
        If Me.mTextBox IsNot Nothing Then Return Me.mTextBox.Text
      End Get
      Set(ByVal value As String)
        If Me.mTextBox IsNot Nothing Then
          ' Nothing is written as an empty string.
          If value Is Nothing Then
            Me.mTextBox.Text = String.Empty
          Else
            Me.mTextBox.Text = value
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
        If Me.Container IsNot Nothing Then Me.Container.Enabled = value
      End Set
    End Property

    Public Overrides ReadOnly Property CanFocus() As Boolean
      Get
        Return Me.mTextBox IsNot Nothing
      End Get
    End Property

    Public Overloads Overrides Function GetMinimumSize() As System.Drawing.Size
      Return New System.Drawing.Size(Me.StandardWidth, View.TEXTBOX_HEIGHT + View.DefaultBottomPadding)
    End Function

    Public Overrides Sub Render(ByVal container As IViewContainer)
      MyBase.Render(container)
      Me.mTextBox = Me.CreateTextBox(String.Empty)

      AddHandler Me.mTextBox.TextChanged, AddressOf Me.OnTextChanged

      ' Re-applies Enabled so that the setter reaches the container created by the base Render.
      Me.Enabled = Me.Enabled
    End Sub

    Public Overrides Sub SetFocus()
      If Me.mTextBox IsNot Nothing Then
        Me.mTextBox.Focus()
      End If
    End Sub

    Private Sub OnTextChanged(ByVal sender As Object, ByVal e As EventArgs)
      Try
        ' Errors from ViewChange are displayed rather than thrown out of the event.
        Me.ViewChange()
      Catch ex As Exception
        Exceptions.Exception.Display(ex)
      End Try
    End Sub
  #End Region 'Methods

  End Class
End Namespace
