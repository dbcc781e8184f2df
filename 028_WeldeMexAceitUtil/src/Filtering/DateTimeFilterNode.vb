' Filters items by comparing a date taken from each item with a stored reference DateTime, and
' offers shared helpers that pick the most or least recent item from a sequence. Validate hands
' the item to the base class's ValidateItem, which gets the value through a value-provider
' interface. It then compares that value with GetReferenceValue's mDateTime and matches when the
' result equals GetValueRelationship's mTemporalRelationship as an Int32, with Invert flipping the
' outcome. The shared helpers read each item directly or through an IItemValueProvider and skip
' values that are not DateTime.
Imports System.Runtime.InteropServices

Namespace Filtering
''' <summary>
''' Marks the class as visible to COM under a fixed class identifier.
''' </summary>
<Guid("8556147B-4BD3-4E3B-A4C1-256CC043D97E"), ComVisible(True)> _
Public Class DateTimeFilterNode
   Inherits ComparativeFilterNodeBase
   Implements IDateTimeFilterNode
   'state

   Private mDateTime As DateTime = DateTime.MinValue
   ''' <summary>
   ''' Left at the enum's zero value by the constructors that take no relationship.
   ''' </summary>
   Private mTemporalRelationship As TemporalRelationshipEnum


   '######################################################################################################################################
   Public Shared Function GetDateTime(ByVal items As IEnumerable, ByVal selectionMethod As TemporalSelectionMethodEnum) As DateTime
      ' When no item is a DateTime, the function ends without Return and yields the default
      ' DateTime, which is DateTime.MinValue.
      Dim item As Object = GetItem(items, selectionMethod, Nothing)   'no value provider, so value must be DateTime

      If TypeOf item Is DateTime Then Return CDate(item)
   End Function

   Public Shared Function GetDateTime(ByVal items As IEnumerable, ByVal selectionMethod As TemporalSelectionMethodEnum, ByVal valueProvider As IItemValueProvider) As DateTime
      Dim item As Object = GetItem(items, selectionMethod, valueProvider)

      If TypeOf item Is DateTime Then Return CDate(item)
   End Function


   Public Shared Function GetItem(ByVal items As IEnumerable, ByVal selectionMethod As TemporalSelectionMethodEnum) As Object
      Return GetItem(items, selectionMethod, Nothing)
   End Function

   ''' <summary>
   ''' Returns the item itself, not its date. A single pass keeps the first DateTime-valued item and
   ''' replaces it only on a strictly later date for MostRecent, or a strictly earlier one for
   ''' LeastRecent. Ties therefore keep the earlier item: dates 3, 1, 3 with MostRecent pick the
   ''' first. Items whose value is not a DateTime, Nothing included, are skipped, and a Nothing
   ''' sequence or None returns Nothing.
   ''' </summary>
   Public Shared Function GetItem(ByVal items As IEnumerable, ByVal selectionMethod As TemporalSelectionMethodEnum, ByVal valueProvider As IItemValueProvider) As Object
      If items Is Nothing OrElse selectionMethod = TemporalSelectionMethodEnum.None Then Return Nothing

      Dim resultItem As Object = Nothing
      Dim resultItemTime As DateTime = DateTime.MinValue

      Dim item As Object
      Dim itemValue As Object
      Dim itemDateTime As DateTime
      Dim comparison As Int32

      For Each item In items
         itemValue = Nothing
         If Not (valueProvider Is Nothing) Then
            itemValue = valueProvider.GetValue(item)
         Else
            itemValue = item
         End If

         If TypeOf itemValue Is DateTime Then
            itemDateTime = CDate(itemValue)

            'check for match
            comparison = itemDateTime.CompareTo(resultItemTime)
            ' The resultItem Is Nothing test accepts the first candidate regardless of the
            ' MinValue seed, which LeastRecent needs because no date compares less than MinValue.
            ' Any other selection method keeps that first candidate.
            If resultItem Is Nothing _
             OrElse (selectionMethod = TemporalSelectionMethodEnum.MostRecent AndAlso comparison > 0) _
             OrElse (selectionMethod = TemporalSelectionMethodEnum.LeastRecent AndAlso comparison < 0) Then
               'primary item found so far, or new item is more recent than previously found item

               resultItem = item
               resultItemTime = itemDateTime
            End If
         End If
      Next

      Return resultItem
   End Function


   '######################################################################################################################################
   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub New(ByVal dateTime As DateTime)
      MyBase.New()
      mDateTime = dateTime
   End Sub

   Public Sub New(ByVal dateTime As DateTime, ByVal relationship As TemporalRelationshipEnum)
      MyBase.New()
      mDateTime = dateTime
      mTemporalRelationship = relationship
   End Sub

   Public Sub New(ByVal dateTime As DateTime, ByVal relationship As TemporalRelationshipEnum, ByVal invert As Boolean)
      MyBase.New(invert)
      mDateTime = dateTime
      mTemporalRelationship = relationship
   End Sub


   '######################################################################################################################################
   Public Property DateTime() As DateTime Implements IDateTimeFilterNode.DateTime
      Get
         Return mDateTime
      End Get
      Set(ByVal value As DateTime)
         mDateTime = value
      End Set
   End Property

   Public Property Relationship() As TemporalRelationshipEnum Implements IDateTimeFilterNode.Relationship
      Get
         Return mTemporalRelationship
      End Get
      Set(ByVal value As TemporalRelationshipEnum)
         mTemporalRelationship = value
      End Set
   End Property


   '######################################################################################################################################
   Private Property IDateTimeFilterNode_Invert() As Boolean Implements IDateTimeFilterNode.Invert
       Get
           ' The interface's Invert reads and writes the base class's flag, which ValidateValue
           ' combines with Xor.
           Return MyBase.Invert
       End Get
       Set(ByVal value As Boolean)
           MyBase.Invert = value
       End Set
   End Property


   ''' <summary>
   ''' ValidateItem only evaluates when this object is an IItemValuesProvider or IItemValueProvider;
   ''' otherwise it yields False.
   ''' </summary>
   Public Overrides Function Validate(ByVal item As Object) As Boolean Implements IDateTimeFilterNode.Validate
      Return ValidateItem(item)
   End Function

   '######################################################################################################################################
   Protected Overrides Function GetReferenceValue() As Object
      ' Returned as a boxed DateTime. When the item value is a DateTime and no comparer is
      ' supplied, the base class compares through IComparable.CompareTo.
      Return mDateTime
   End Function

   Protected Overrides Function GetValueRelationship() As Int32
      ' The comparison result must equal this enum's numeric value for the item to match.
      Return mTemporalRelationship
   End Function

End Class
End Namespace
