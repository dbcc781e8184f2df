Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Filtering

Namespace Filtering
''' <summary>
''' Represents a logic tree node which will compute an and/or/xor operation on the direct descendants.  If Invert is True then
''' the values will be reversed, i.e. an And node with true descendants becomes false.
''' Xor logic is such that it will return true if exactly one of the descendents computes to true.
''' </summary>
<ComVisible(True)> _
<Guid("C9932AA5-26A3-4EF3-A0E6-2B2DF58DE6FA")> _
Public NotInheritable Class LogicFilterNode
    Inherits FilterNodeBase
    Implements ILogicFilterNode

    Private mNodes As New FilterNodeCollection()
    Private mOperation As LogicOperationsEnum = LogicOperationsEnum.And

#Region " Constructor(s) "

    Public Sub New()
    End Sub

    Public Sub New(ByVal operation As LogicOperationsEnum)
        mOperation = operation
    End Sub

    Public Sub New(ByVal operation As LogicOperationsEnum, ByVal invert As Boolean)
        MyBase.New(invert)
        mOperation = operation
    End Sub

#End Region

    Public ReadOnly Property Nodes As FilterNodeCollection Implements ILogicFilterNode.Nodes
        Get
            Return mNodes
        End Get
    End Property

    Public Property Operation() As LogicOperationsEnum Implements ILogicFilterNode.Operation
        Get
            Return mOperation
        End Get
        Set(ByVal value As LogicOperationsEnum)
            mOperation = value
        End Set
    End Property

    ''' <summary>
    ''' This is reachable only through the ILogicFilterNode cast used in Validate, and it returns
    ''' the base value. The inherited public Invert stays settable.
    ''' </summary>
    Private Shadows ReadOnly Property Invert As Boolean Implements ILogicFilterNode.Invert
        Get
            Return MyBase.Invert
        End Get
    End Property

    ''' <summary>
    ''' Overrides the base validation method adding logic to compute the boolean logic of the contained nodes.
    ''' </summary>
    Public Overrides Function Validate(ByVal item As Object) As Boolean Implements ILogicFilterNode.Validate
        ' An empty node list counts as a match for every operation, or as a non-match when
        ' inverted.
        If (mNodes.Count = 0) Then
            Return Not DirectCast(Me, ILogicFilterNode).Invert
        End If

        Select Case mOperation
            Case LogicOperationsEnum.And
                ' Stops at the first child that fails, so later children are not evaluated.
                For Each node In mNodes
                    If (node.Validate(item) = False) Then
                        Return DirectCast(Me, ILogicFilterNode).Invert
                    End If
                Next
                Return Not DirectCast(Me, ILogicFilterNode).Invert
            Case LogicOperationsEnum.Or
                ' Stops at the first child that passes.
                For Each node In mNodes
                    If (node.Validate(item) = True) Then
                        Return Not DirectCast(Me, ILogicFilterNode).Invert
                    End If
                Next
                Return DirectCast(Me, ILogicFilterNode).Invert
            Case LogicOperationsEnum.Xor
                ' Xor here means exactly one child is true. For example, true/false/false matches,
                ' true/true fails at the second true, and all false fails.
                Dim andValue As Boolean
                Dim setAndValue As Boolean

                For Each node In mNodes
                    If (node.Validate(item) = True) Then
                        If (setAndValue = False) Then
                            ' If andValue is not set then set it to the valid 
                            ' condition of the first true node
                            andValue = True
                            setAndValue = True
                        Else
                            ' Return false if more than one of the nodes is true
                            Return DirectCast(Me, ILogicFilterNode).Invert
                        End If
                    End If
                Next

                ' Reaching this line means at most one child was true. With no true child this
                ' returns Invert.
                Return andValue Xor DirectCast(Me, ILogicFilterNode).Invert
        End Select
    End Function

End Class
End Namespace
