' Restricts a text box to numeric input. Keystrokes are filtered to digits, the current culture's
' separators and negative sign, and a few control characters, and on leaving the box the text is
' clamped into the Minimum to Maximum range. Disabling the box blanks its text and keeps it in
' mText, and re-enabling restores it. Leaving the box also refreshes mText.
Option Compare Text

Namespace Forms
    Public Class NumericTextBox
        Inherits TextBox

        ''' <summary>
        ''' Both default to 0, so OnLeave clamps any value to 0 unless the range is set.
        ''' </summary>
        Private mMinimum As Decimal, mMaximum As Decimal
        ''' <summary>
        ''' Text kept while the box is disabled and put back when it is enabled.
        ''' </summary>
        Private mText As String = String.Empty

        Public Property DecimalValue() As Decimal
            Get
                ' Decimal.Parse throws on empty or non-numeric text, such as the blank text of a
                ' disabled box.
                Return Decimal.Parse(Me.Text)
            End Get
            Set(ByVal value As Decimal)
                Me.Text = value.ToString
            End Set
        End Property

        Public Property Minimum() As Decimal
            Get
                Return mMinimum
            End Get
            Set(ByVal value As Decimal)
                mMinimum = value
            End Set
        End Property

        Public Property Maximum() As Decimal
            Get
                Return mMaximum
            End Get
            Set(ByVal value As Decimal)
                mMaximum = value
            End Set
        End Property

        ''' <summary>
        ''' Shadows the base property, so the blanking and restoring happen only when Enabled is set
        ''' through a NumericTextBox reference.
        ''' </summary>
        Public Shadows Property Enabled() As Boolean
            Get
                Return MyBase.Enabled
            End Get
            Set(ByVal value As Boolean)
                If value AndAlso Not MyBase.Enabled Then
                    Me.Text = mText
                    MyBase.Enabled = value
                ElseIf Not value AndAlso MyBase.Enabled Then
                    mText = Me.Text
                    Me.Text = String.Empty
                    MyBase.Enabled = value
                End If

            End Set
        End Property

        Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
            MyBase.OnKeyPress(e)

            Dim nfi As System.Globalization.NumberFormatInfo = System.Globalization.CultureInfo.CurrentCulture.NumberFormat
            Dim decimalSep As String = nfi.NumberDecimalSeparator
            Dim groupSep As String = nfi.NumberGroupSeparator
            Dim negativeSign As String = nfi.NegativeSign

            Dim keyInput As String = e.KeyChar.ToString()

            ' Each key is checked on its own, without regard to its position, so text such as --1
            ' can still be typed. OnLeave deals with it later.
            If Char.IsDigit(e.KeyChar) Then
                ' Digits are OK
            ElseIf keyInput.Equals(decimalSep) OrElse keyInput.Equals(groupSep) _
               OrElse keyInput.Equals(negativeSign) OrElse e.KeyChar = vbBack _
               OrElse e.KeyChar = ChrW(1) OrElse e.KeyChar = ChrW(3) OrElse e.KeyChar = ChrW(22) OrElse e.KeyChar = ChrW(24) Then
                ' Decimal separator is OK
            Else
                ' Consume this invalid key
                e.Handled = True
            End If
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            If Me.Text <> String.Empty Then
                Dim value As Decimal

                ' For example, with range 0 to 100, 150 becomes 100, -5 becomes 0, and unparseable
                ' text such as 1-2 becomes 0. Empty text is left as is.
                If Decimal.TryParse(Me.Text, value) Then
                    If value < mMinimum Then
                        Me.Text = mMinimum.ToString
                    ElseIf value > mMaximum Then
                        Me.Text = mMaximum.ToString
                    End If
                Else
                    Me.Text = mMinimum.ToString
                End If
            End If
            mText = Me.Text
            MyBase.OnLeave(e)
        End Sub
    End Class
End Namespace
