' Extends NumericUpDown by reading Value before handing validation to the base control.
Option Compare Text

Namespace Forms
    Public Class NumericUpDownEx
        Inherits NumericUpDown

        Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
            Dim selected As Decimal = Me.Value
            MyBase.OnValidating(e)
        End Sub
    End Class
End Namespace
