Namespace Filtering
''' <summary>
''' Base for nodes that pass an item when comparing its value with a reference value gives the
''' relationship that GetValueRelationship selects.
''' </summary>
Public MustInherit Class ComparativeFilterNodeBase
   Inherits FilterNodeBase
   'has no state

   Protected MustOverride Function GetReferenceValue() As Object
   Protected MustOverride Function GetValueRelationship() As Int32


   '######################################################################################################################################
   Protected Shared Function IsComparativeRelationship(ByVal relationship As Int32) As Boolean
      Return System.Enum.IsDefined(GetType(ComparativeRelationshipEnum), relationship)
   End Function


   ''' <summary>
   ''' Only the sign of the comparer result counts, so a result of 5 and a result of 1 both give
   ''' GreaterThan.
   ''' </summary>
   Protected Shared Function ToComparativeRelationship(ByVal relationship As Int32) As ComparativeRelationshipEnum
      If relationship = 0 Then
         Return ComparativeRelationshipEnum.EqualTo

      ElseIf relationship < 0 Then
         Return ComparativeRelationshipEnum.LessThan

      ElseIf relationship > 0 Then
         Return ComparativeRelationshipEnum.GreaterThan

      End If
   End Function


   Protected Shared Function ToComparativeRelationship(ByVal relationship As Int32, ByVal strict As Boolean) As ComparativeRelationshipEnum
      ' When strict, any number that is not a defined ComparativeRelationshipEnum member is
      ' rejected. Otherwise any Int32 is accepted and classified by its sign.
      If strict AndAlso Not IsComparativeRelationship(relationship) Then Throw New ArgumentOutOfRangeException

      Return ToComparativeRelationship(relationship)
   End Function


   '######################################################################################################################################
   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub New(ByVal invert As Boolean)
      MyBase.New(invert)
   End Sub


   '######################################################################################################################################
   Protected Overridable ReadOnly Property Comparer() As IComparer
      Get
         'default just returns type's default comparer (same behavior as Array.Sort).
         'alternatively, a derived class may override and supply a user-defined comparer

         Return Nothing
      End Get
   End Property


   ''' <summary>
   ''' A values provider takes precedence, and the item passes if any one of its values passes. An
   ''' empty collection gives False. A Nothing collection falls back to the single-value provider.
   ''' With neither interface the result is False.
   ''' </summary>
   Protected Function ValidateItem(ByVal item As Object) As Boolean

      'try to get values collection if object can provide values

      If TypeOf Me Is IItemValuesProvider Then
         Dim values As ICollection = DirectCast(Me, IItemValuesProvider).GetValues(item)
         If Not (values Is Nothing) Then
            For Each value As Object In values
               If ValidateValue(value) Then Return True
            Next
            Return False
         End If
      End If

      If TypeOf Me Is IItemValueProvider Then
         'get single value to evaluate

         Return ValidateValue(DirectCast(Me, IItemValueProvider).GetValue(item))
      End If
   End Function


   Protected Overridable Function ValidateValue(ByVal value As Object) As Boolean
      Return ValidateValue(value, GetValueRelationship)
   End Function


   Protected Function ValidateValue(ByVal value As Object, ByVal valueRelationship As Int32) As Boolean
      ' Comparison binds tighter than Xor, so Invert flips the final result. An inverted node
      ' passes exactly the values that fail the relationship.
      Return CompareWithReference(value) = valueRelationship Xor Me.Invert
   End Function


   Private Function CompareWithReference(ByVal value As Object) As ComparativeRelationshipEnum
      Dim refValue As Object = GetReferenceValue()

      ' The value is the left operand, so LessThan means the value sorts before the reference.
      If Not (Comparer Is Nothing) Then
         'first check for user-defined comparer
         Return ToComparativeRelationship(Comparer.Compare(value, refValue))

      ElseIf TypeOf Me Is IComparer Then
         'second check if filter object is its own comparer to evaluate
         Return ToComparativeRelationship(DirectCast(Me, IComparer).Compare(value, refValue))

      ElseIf TypeOf value Is IComparable Then
         'third check if value object is comparer to evaluate
         Return ToComparativeRelationship(DirectCast(value, IComparable).CompareTo(refValue))

      ElseIf value Is Nothing Then
         'an item without a value sorts before any reference, and equals none but Nothing
         Return ToComparativeRelationship(If(refValue Is Nothing, 0, -1))

      End If
   End Function

End Class
End Namespace
