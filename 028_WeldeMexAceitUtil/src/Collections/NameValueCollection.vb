' Turns delimited text such as "a=1;b=2" into name/value pairs and back again. Parse splits on the
' separators, keeps each part whose pairing character comes after its first position, trims both
' halves and adds them; Join writes each key, the pairing character and the value, separated by
' the delimiter.
Imports System.Collections.Specialized

Namespace Collections

	''' <summary>
	''' NameValueCollection.
	''' </summary>
    Public Class NameValueCollection
        Inherits KeyedValueCollection(Of String)

        Public Shared Sub Parse(ByRef nameValueCollection As System.Collections.Specialized.NameValueCollection, ByVal text As String, ByVal pairingCharacter As Char, ByVal ParamArray listSeparators() As Char)
            If Not [String].IsNullOrEmpty(text) AndAlso (text.Length > 0) Then
                For Each part As String In text.Split(listSeparators)
                    Dim index As Integer = part.IndexOf(pairingCharacter)
                    If index > 0 Then
                        ' The target is created only once a pair is found, so text with no pairs
                        ' leaves a Nothing argument as Nothing; Add appends, so a repeated name
                        ' gathers several values.
                        If (nameValueCollection Is Nothing) Then nameValueCollection = New NameValueCollection
                        ' Only the first pairing character splits, so "a=b=c" gives the name "a"
                        ' and the value "b=c".
                        nameValueCollection.Add(Trim(part.Substring(0, index)), Trim(part.Substring(index + 1)))
                    End If
                Next
            End If
        End Sub

        Public Shared Function Join(ByVal nameValueCollection As System.Collections.Specialized.NameValueCollection, ByVal pairingCharacter As Char, ByVal listDelimiter As Char) As String
            ' A Nothing or empty collection yields Nothing, because the function ends without a
            ' Return; each value is the key's values joined with commas.
            If (nameValueCollection IsNot Nothing) AndAlso (nameValueCollection.Count > 0) Then
                Dim text As String
                For index As Integer = 0 To nameValueCollection.Count - 1
                    Dim key As String = nameValueCollection.Keys(index)
                    Dim value As String = nameValueCollection(index)
                    Dim part As String = key & pairingCharacter & value
                    If (text IsNot Nothing) Then
                        text &= listDelimiter & part
                    Else
                        text = part
                    End If
                Next index
                Return text
            End If
        End Function

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal collection As System.Collections.Specialized.NameValueCollection)
            MyBase.New(collection)
        End Sub

        Public Sub New(ByVal text As String, ByVal pairingCharacter As Char, ByVal ParamArray listSeparators() As Char)
            MyBase.New()
            ' Me is never Nothing, so Parse fills this instance instead of creating a new one.
            Parse(Me, text, pairingCharacter, listSeparators)
        End Sub

    End Class

End Namespace
