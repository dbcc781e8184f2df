' Fills an associative drop-down list with every value of enumeration E at construction,
' optionally preceded by the default value of E. The selection is exposed typed as E, and with no
' selection Item returns the default of E.
Option Compare Text

Namespace Forms
    Public Class EnumeratedComboBox(Of E)
        Inherits AssociativeComboBox

        Public Sub New(ByVal allowEmptySelection As Boolean)
            Me.New(allowEmptySelection, AddressOf Util.Enum.GetEnumText)
        End Sub

        Public Sub New(ByVal allowEmptySelection As Boolean, ByVal textDelegate As Util.Strings.StringConversionDelegate)
            MyBase.New(textDelegate)

            MyBase.DropDownStyle = ComboBoxStyle.DropDownList
            Me.ItemHeight = 13

            Dim values As List(Of E) = New List(Of E)(System.Enum.GetValues(GetType(E)))
            ' CType(Nothing, E) is the default value of E, listed first as the empty choice.
            If allowEmptySelection Then values.Insert(0, CType(Nothing, E))

            Me.Refill(values, False)
        End Sub

        Public Shadows Property Item() As E
            Get
                If Not MyBase.Item Is Nothing Then
                    Return CType(MyBase.Item, E)
                Else
                    Return CType(Nothing, E)
                End If
            End Get
            Set(ByVal value As E)
                MyBase.Item = value
            End Set
        End Property
    End Class
End Namespace
