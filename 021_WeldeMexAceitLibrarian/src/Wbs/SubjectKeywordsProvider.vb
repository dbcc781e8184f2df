' Returns the subject keyword values of an item that implements ISubjectKeywords, for filters to
' test against.
Option Explicit On
Option Strict On
Option Compare Text

Imports WeldeMex.Aceit.Util.Filtering

Namespace Wbs
    Public Class SubjectKeywordsProvider
        Implements IItemValuesProvider

        Public Sub New()
            MyBase.New()
        End Sub

        Public Function GetValues(item As Object) As System.Collections.ICollection Implements IItemValuesProvider.GetValues
            Dim subjectKeywords As ISubjectKeywords

            If TypeOf item Is ISubjectKeywords Then
                subjectKeywords = CType(item, ISubjectKeywords)
                Return subjectKeywords.Values
            End If

            ' Every other item gives Nothing, not an empty collection. That includes a Nothing
            ' item, because TypeOf Nothing is False.
            Return Nothing
        End Function
    End Class
End Namespace
