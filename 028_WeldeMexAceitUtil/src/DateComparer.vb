Option Compare Text
Imports System.Collections.Generic

''' <summary>
''' Orders DateTime values and strings parsed with the current culture. Anything that cannot be
''' parsed, including Nothing, counts as DateTime.MinValue, so it sorts first and ties with other
''' such values.
''' </summary>
Public Class DateComparer
    Inherits Comparer(Of Object)

    Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
        Dim x_Date = GetDate(x)
        Dim y_Date = GetDate(y)
        Return x_Date.CompareTo(y_Date)
    End Function

    Private Function GetDate(ByVal value As Object) As DateTime

        Try
            If TypeOf (value) Is DateTime Then
                Return DirectCast(value, DateTime)
            Else
                'Let DateTime.Parse set the year if it is ambiguous. It is better to sort 10 January before 10 December for the wrong year than vice versa.
                Return DateTime.Parse(CType(value, String))
            End If
        Catch ex As Exception
            Return DateTime.MinValue
        End Try

    End Function

End Class
