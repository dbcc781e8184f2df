' Returns the phase code values of any item that implements IPhaseCodes, for filters to match
' against.
Option Explicit On
Option Strict On
Option Compare Text

Imports WeldeMex.Aceit.Util.Filtering

Namespace Wbs
    Public Class PhaseCodesProvider
        Implements IItemValuesProvider

        Public Sub New()
            MyBase.New()
        End Sub

        Public Function GetValues(item As Object) As System.Collections.ICollection Implements IItemValuesProvider.GetValues
            Dim subjectCodes As IPhaseCodes

            If TypeOf item Is IPhaseCodes Then
                subjectCodes = CType(item, IPhaseCodes)
                Return subjectCodes.Values
            End If

            ' Any other item yields Nothing rather than an empty collection. That includes Nothing
            ' itself, since TypeOf Nothing is False.
            Return Nothing
        End Function
    End Class
End Namespace
