' Filter node that compares items against a stored numeric reference value using a numeric
' relationship. It keeps the number and relationship and hands them to ComparativeFilterNodeBase
' through GetReferenceValue and GetValueRelationship, while Validate delegates to the base
' ValidateItem. Numbers are checked against a fixed list of runtime types when they are assigned.
Option Compare Text

Imports System.Runtime.InteropServices

Namespace Filtering
<Guid("CA0BA3D4-CDD0-41BE-A6DC-C96032253895")> _
<ComVisible(True)> _
Public Class NumericFilterNode
    Inherits ComparativeFilterNodeBase
    Implements INumericFilterNode

    ''' <summary>
    ''' Runtime types accepted as numbers, built once in the shared constructor; dates, time spans
    ''' and characters count as numbers too.
    ''' </summary>
    Private Shared sNumericTypes As ArrayList

    Shared Sub New()
        sNumericTypes = New ArrayList()
        sNumericTypes.Add(GetType(Int32))
        sNumericTypes.Add(GetType(Double))
        sNumericTypes.Add(GetType(Decimal))
        sNumericTypes.Add(GetType([Enum]))
        sNumericTypes.Add(GetType(Byte))
        sNumericTypes.Add(GetType(Char))
        sNumericTypes.Add(GetType(DateTime))
        sNumericTypes.Add(GetType(TimeSpan))
        sNumericTypes.Add(GetType(Int16))
        sNumericTypes.Add(GetType(Single))
        sNumericTypes.Add(GetType(UInt16))
        sNumericTypes.Add(GetType(UInt32))
        sNumericTypes.Add(GetType(Int64))
        sNumericTypes.Add(GetType(UInt64))
    End Sub

#Region " Shared Methods "

    ''' <summary>
    ''' Matches the value's exact runtime type, so 5 (Int32) and 2.5 (Double) pass, while Nothing or
    ''' a type absent from the list, such as SByte or String, returns False.
    ''' </summary>
    Protected Shared Function IsNumeric(ByVal value As Object) As Boolean
        ' Compare GetType(value) to list of numeric types.

        If (value Is Nothing OrElse sNumericTypes.IndexOf(value.GetType()) < 0) Then
            Return False
        End If

        Return True
    End Function

#End Region

#Region " Constructor(s) "

    ''' <summary>
    ''' Leaves Number as Nothing, which could not be assigned through the property because IsNumeric
    ''' rejects Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal number As Object)
        ' Assigns through the property so a non-numeric argument throws ArgumentException from the
        ' constructor.
        Me.Number = number
    End Sub

    Public Sub New(ByVal number As Object, ByVal relationship As NumericRelationshipEnum)
        Me.Number = number
        mNumericRelationship = relationship
    End Sub

    Public Sub New(ByVal number As Object, ByVal relationship As NumericRelationshipEnum, ByVal invert As Boolean)
        MyBase.New(invert)
        Me.Number = number
        mNumericRelationship = relationship
    End Sub

#End Region

#Region " Public Properties "

    Private mNumber As Object

    Public Property Number() As Object Implements INumericFilterNode.Number
        Get
            Return mNumber
        End Get
        Set(ByVal value As Object)
            If (IsNumeric(value) = True) Then
                mNumber = value
            Else
                Throw New ArgumentException("value must be numeric")
            End If
        End Set
    End Property

    Private mNumericRelationship As NumericRelationshipEnum

    Public Property Relationship() As NumericRelationshipEnum Implements INumericFilterNode.Relationship
        Get
            Return mNumericRelationship
        End Get
        Set(ByVal value As NumericRelationshipEnum)
            mNumericRelationship = value
        End Set
    End Property

    ''' <summary>
    ''' Private, so Invert is reachable only through INumericFilterNode; it reads and writes the
    ''' base flag.
    ''' </summary>
    Private Overloads Property Invert As Boolean Implements INumericFilterNode.Invert
        Get
            Return MyBase.Invert
        End Get
        Set(value As Boolean)
            MyBase.Invert = value
        End Set
    End Property

#End Region

#Region " Public Methods "

    Public Overrides Function Validate(ByVal item As Object) As Boolean Implements INumericFilterNode.Validate
        Return ValidateItem(item)
    End Function

#End Region

#Region " Protected Methods "

    Protected Overrides Function GetReferenceValue() As Object
        Return mNumber
    End Function

    ''' <summary>
    ''' Passes the enum as its underlying integer, the relationship code the base class works with.
    ''' </summary>
    Protected Overrides Function GetValueRelationship() As Integer
        Return CType(mNumericRelationship, Integer)
    End Function

#End Region

End Class
End Namespace
