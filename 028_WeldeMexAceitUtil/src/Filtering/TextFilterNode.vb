' Filter node that tests string values against stored text. Relationships that
' ComparativeFilterNodeBase classifies as comparative are handed to the base comparison, with
' Comparer supplying case-insensitive ordering when requested. Contains, StartsWith and EndsWith
' are handled here by plain string searches, with CaseInsensitive lowering both sides first and
' Invert flipping the outcome.
Option Compare Text

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Collections
Imports System

Namespace Filtering
<Guid("D982C7F4-D530-4911-97AD-E994C733A181")> _
<ComVisible(True)> _
Public Class TextFilterNode
    Inherits ComparativeFilterNodeBase
    Implements ITextFilterNode

#Region " Constructor(s) "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Leaves the relationship at its enum default and case sensitivity off.
    ''' </summary>
    Public Sub New(ByVal text As String)
        mText = text
    End Sub

    Public Sub New(ByVal text As String, ByVal relationship As TextualRelationshipEnum, ByVal caseInsensitive As Boolean)
        mText = text
        mTextualRelationship = relationship
        mCaseInsensitive = caseInsensitive
    End Sub

    Public Sub New(ByVal text As String, ByVal relationship As TextualRelationshipEnum, ByVal caseInsensitive As Boolean, ByVal invert As Boolean)
        MyBase.New(invert)
        mText = text
        mTextualRelationship = relationship
        mCaseInsensitive = caseInsensitive
    End Sub

#End Region

#Region " Public Properties "

    Private mText As String

    Public Property Text() As String Implements ITextFilterNode.Text
        Get
            Return mText
        End Get
        Set(ByVal value As String)
            mText = value
        End Set
    End Property

    Private mTextualRelationship As TextualRelationshipEnum

    Public Property Relationship() As TextualRelationshipEnum Implements ITextFilterNode.Relationship
        Get
            Return mTextualRelationship
        End Get
        Set(ByVal value As TextualRelationshipEnum)
            mTextualRelationship = value
        End Set
    End Property

    Private mCaseInsensitive As Boolean

    Public Property CaseInsensitive() As Boolean Implements ITextFilterNode.CaseInsensitive
        Get
            Return mCaseInsensitive
        End Get
        Set(ByVal value As Boolean)
            mCaseInsensitive = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new CaseInsensitiveComparer on every read when CaseInsensitive is set; otherwise
    ''' the getter falls through and returns Nothing.
    ''' </summary>
    Protected Overrides ReadOnly Property Comparer() As IComparer
        Get
            If (mCaseInsensitive = True) Then
                Return New CaseInsensitiveComparer()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Private, so outside code reaches Invert only through ITextFilterNode; inside the class
    ''' Me.Invert resolves here and reads the base flag.
    ''' </summary>
    Private Overloads Property Invert As Boolean Implements ITextFilterNode.Invert
        Get
            Return MyBase.Invert
        End Get
        Set(value As Boolean)
            MyBase.Invert = value
        End Set
    End Property

#End Region

#Region " Public Methods "

    Public Overrides Function Validate(ByVal item As Object) As Boolean Implements ITextFilterNode.Validate
        Return ValidateItem(item)
    End Function
#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Comparative relationships go to the base overload together with the relationship code; the
    ''' textual tests below only run for non-comparative relationships.
    ''' </summary>
    Protected Overrides Function ValidateValue(ByVal value As Object) As Boolean
        If (ComparativeFilterNodeBase.IsComparativeRelationship(CType(mTextualRelationship, Integer)) = True) Then
            Return MyBase.ValidateValue(value, CType(mTextualRelationship, Integer))
        End If

        ' A value that is not a String, including Nothing, skips the textual tests, and the
        ' function then returns False regardless of Invert.
        If (TypeOf value Is String) Then
            Dim compValue As String = DirectCast(value, String)
            Dim refValue As String = mText

            ' When the reference text is Nothing the tests are skipped and False is returned.
            If (compValue IsNot Nothing AndAlso refValue IsNot Nothing) Then
                ' Lowering follows the current culture; Option Compare Text has no effect on
                ' IndexOf, StartsWith or EndsWith, which is why both strings are lowered
                ' explicitly.
                If (mCaseInsensitive = True) Then
                    compValue = compValue.ToLower()
                    refValue = refValue.ToLower()
                End If

                ' Example: with CaseInsensitive set, value "Weld Joint" and Text "JOINT" become
                ' "weld joint" and "joint"; IndexOf gives 5, so the result is True, or False when
                ' Invert is set.
                If (mTextualRelationship = TextualRelationshipEnum.Contains) Then
                    Return (compValue.IndexOf(refValue) >= 0) Xor Me.Invert
                ElseIf (mTextualRelationship = TextualRelationshipEnum.StartsWith) Then
                    Return compValue.StartsWith(refValue) Xor Me.Invert
                ElseIf (mTextualRelationship = TextualRelationshipEnum.EndsWith) Then
                    Return compValue.EndsWith(refValue) Xor Me.Invert
                End If
            ElseIf (compValue Is Nothing AndAlso refValue Is Nothing) Then
                Return Not Me.Invert
            End If
        End If
    End Function

    Protected Overrides Function GetReferenceValue() As Object
        Return mText
    End Function

    Protected Overrides Function GetValueRelationship() As Integer
        Return CType(mTextualRelationship, Integer)
    End Function

#End Region

End Class
End Namespace
