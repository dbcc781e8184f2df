' Makes a TextBox the target of a TextWriter, so whatever is written through it is appended to the
' box. The base TextWriter routes its other Write overloads down to Write(Char), and
' WriteLine(String) appends the line plus CR LF in one call.
Imports System.IO
Imports System.Windows.Forms
Namespace Forms
  Public Class TextBoxWriter
    Inherits TextWriter

  #Region " Data "
    Private mTextBox As TextBox
  #End Region

  #Region " Construction "
    Public Sub New(ByVal textBox As TextBox)
      MyBase.New()
      If textBox IsNot Nothing Then
        Me.mTextBox = textBox
      Else
        Throw New ArgumentNullException("textBox")
      End If
    End Sub
  #End Region

  #Region " Methods "
    Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
      Get
        Return System.Text.Encoding.Default
      End Get
    End Property

    Public Overrides Sub Write(ByVal value As Char)
      If Me.mTextBox IsNot Nothing Then Me.mTextBox.AppendText(value)
    End Sub

    Public Overrides Sub WriteLine(ByVal line As String)
      If Me.mTextBox IsNot Nothing Then Me.mTextBox.AppendText(line + vbCrLf)
    End Sub

    Public Overrides Sub Close()
      ' Later writes are silently dropped, because both write methods check for a missing box.
      Me.mTextBox = Nothing
    End Sub
  #End Region

  End Class
End Namespace
