' Splits a call expression such as "r=f(a,b)" into an optional assignment target, a function name
' and its top-level arguments, and stores each argument as a string item. The constructor does all
' the parsing; the properties only hold its results and can be changed afterwards.
Imports System

Namespace Collections
	''' <summary>
	''' ParametersCollection.
	''' </summary>
	Public Class ParametersCollection
        Inherits GenericCollection(Of String)

        Private mFunctionName As String
        Private mHasFunctionAssignment As Boolean
        Private mFunctionAssignment As String

        Public Sub New(ByVal [function] As String)
            MyBase.New()
            ' Only an "=" before the first "(" marks an assignment.
            Dim FirstParenthesis As Integer = [function].IndexOf("("c)
            If FirstParenthesis < 0 Then FirstParenthesis = [function].Length
            ' When no '=' comes before the first '(', EndOfFunctionReturn stays -1, so the +1 in
            ' the next lines starts both the name and the parenthesis search at index 0.
            Dim EndOfFunctionReturn As Integer = [function].IndexOf("="c, 0, FirstParenthesis)
            If EndOfFunctionReturn >= 0 Then
                mHasFunctionAssignment = True
                mFunctionAssignment = [function].Substring(0, EndOfFunctionReturn)
            End If
            Dim StartOfParameters As Integer = [function].IndexOf("("c, EndOfFunctionReturn + 1) + 1
            mFunctionName = [function].Substring(EndOfFunctionReturn + 1, StartOfParameters - EndOfFunctionReturn - 1)
            Dim length As Integer
            ' The last character, expected to be the closing parenthesis, is left out of the
            ' argument scan.
            length = [function].Length - 1
            Do While StartOfParameters < length
                Dim ParameterLength As Integer = -1
                Dim ParenthesisLevel As Integer = 0
                Dim InsideFunctionString As Boolean = False
                Dim InsideCommentString As Boolean = False
                Dim i As Integer
                i = StartOfParameters
                ' A comma ends an argument only at nesting level 0 and outside quotes; text
                ' between single quotes or between double quotes is skipped, so "f(g(a,b),'x,y')"
                ' yields "g(a,b)" and "'x,y'".
                Do While i < length AndAlso ParameterLength < 0
                    Dim c As Char = [function](i)
                    If InsideCommentString Then
                        If c = "'"c Then InsideCommentString = False
                    ElseIf InsideFunctionString Then
                        If c = """"c Then InsideFunctionString = False
                    Else
                        If c = "'"c Then
                            InsideCommentString = True
                        ElseIf c = """"c Then
                            InsideFunctionString = True
                        ElseIf c = "("c Then
                            ParenthesisLevel += 1
                        ElseIf c = ")"c Then
                            ParenthesisLevel -= 1
                        ElseIf (c = ","c) AndAlso (ParenthesisLevel = 0) Then
                            ParameterLength = i - StartOfParameters
                        End If
                    End If
                    i += 1
                Loop
                ' Trace for "r=f(a,b)": the scan stops at the comma, gives "a" and resumes one
                ' past the comma at index 6; the last argument has no comma, so it runs up to the
                ' excluded final character and gives "b". Arguments are not trimmed, so "f(a, b)"
                ' yields " b".
                If ParameterLength >= 0 Then
                    MyBase.Add([function].Substring(StartOfParameters, ParameterLength))
                Else
                    MyBase.Add([function].Substring(StartOfParameters, length - StartOfParameters))
                End If
                StartOfParameters = i
            Loop
        End Sub

        Public Property FunctionName As String
            Get
                Return mFunctionName
            End Get
            Set(ByVal value As String)
                mFunctionName = value
            End Set
        End Property

        Public Property FunctionAssignment As String
            Get
                Return mFunctionAssignment
            End Get
            Set(ByVal value As String)
                mFunctionAssignment = value
            End Set
        End Property

        Public Property HasFunctionAssignment As Boolean
            Get
                Return mHasFunctionAssignment
            End Get
            Set(ByVal value As Boolean)
                mHasFunctionAssignment = value
            End Set
        End Property

        Default Public Overloads Property Item(ByVal index As Integer) As String
            Get
                Item = MyBase.Item(index)
            End Get
            Set(ByVal Value As String)
                ' An index outside 0 to Count-1 is silently ignored; an in-range value replaces
                ' the item by removing it and inserting the new one at the same position.
                If (0 <= index) AndAlso (index < Me.Count) Then
                    Me.RemoveAt(index)
                    Me.Insert(index, Value)
                End If
            End Set
        End Property

    End Class

End Namespace
