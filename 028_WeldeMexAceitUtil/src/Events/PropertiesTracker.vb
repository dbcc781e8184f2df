Imports System.Reflection

Namespace Events
    ''' <summary>
    ''' For each key from Runtime.GetCallingMethod, records the value held before its first change.
    ''' For example, "A" to "B" stores "A", and "B" to "C" keeps "A". Going from "C" back to "A"
    ''' removes the entry, and the event may report a revert.
    ''' </summary>
    Public Class PropertiesTracker
        Private mOwner As IModificationSemantics
        Private mModifiedEvent As ModifiedEventDelegate

        Private mModifiedProperties As New Hashtable
        ''' <summary>
        ''' While disabled, SetValue still assigns the value but records nothing and raises no
        ''' event.
        ''' </summary>
        Private mIsDisabled As Boolean

        Public Sub New(ByVal owner As IModificationSemantics, ByVal modifiedEvent As ModifiedEventDelegate)
            mOwner = owner
            mModifiedEvent = modifiedEvent
        End Sub

        ''' <summary>
        ''' True while at least one key still differs from its first recorded value.
        ''' </summary>
        Public ReadOnly Property HasModifiedValues() As Boolean
            Get
                Return mModifiedProperties.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Forgets all originals, so the current values become the new baseline.
        ''' </summary>
        Public Sub Reset()
            mModifiedProperties.Clear()
        End Sub

        Public Sub Enable()
            mIsDisabled = False
        End Sub

        Public Sub Disable()
            mIsDisabled = True
        End Sub

#Region "Auto Detect Modifications"

        ''' <summary>
        ''' Returns True when the value changed, whether or not tracking is enabled, and False
        ''' otherwise. Assigning SetValue inside only sets the revert flag passed to the event,
        ''' because Return True replaces it.
        ''' </summary>
        Public Function SetValue(ByRef currentValue As String, ByVal newValue As String) As Boolean
            ' Nothing and an empty string compare as different, so either one replacing the other
            ' counts as a change.
            If Compare(newValue, currentValue) <> 0 Then
                If mIsDisabled = False Then

                    Dim callingMethod As MethodBase = Runtime.GetCallingMethod

                    ' to flag this object as modified we add this modification to list
                    ' of modified properties. if this is the first modification then we
                    ' add it to list.
                    If mModifiedProperties.ContainsKey(callingMethod) = False Then
                        ' Stores the value before the first change. Later changes keep this
                        ' original.
                        mModifiedProperties.Add(callingMethod, currentValue)
                    Else
                        Dim originalValue As IComparable = CType(mModifiedProperties(callingMethod), IComparable)
                        ' if the original value was different, but equal to the new value this
                        ' change cancels the modification record. this could be the result
                        ' of a ctrl+z of the change or someone typing the change back in
                        If Compare(newValue, originalValue) = 0 Then
                            mModifiedProperties.Remove(callingMethod)
                            ' A revert is reported only if the owner has no other changes.
                            ' IsModified therefore has to read tracker state that already reflects
                            ' the removal.
                            SetValue = Not mOwner.IsModified
                        End If
                    End If

                    ' set the value to the new value
                    currentValue = newValue

                    ' note that when updating we record the first change to every property
                    ' so if we do change property e then p then we will have a list of p, e
                    ' it is important that this end up in the redo stack in that order so
                    ' when the user undos the p, e is also undone. if names come before props
                    ' and we undo the name change first then the property change would fix the
                    ' name which is not what we want, when undoing we want the first change to end up on te
                    ' redo stack last
                    mModifiedEvent(mOwner, New ModifiedEventArgs(callingMethod, SetValue))
                Else
                    ' Disabled path: the value is assigned with no record and no event.
                    currentValue = newValue
                End If

                Return True
            End If
        End Function

        ''' <summary>
        ''' DateTime.CompareTo compares ticks only, so the same clock time with a different Kind
        ''' counts as no change.
        ''' </summary>
        Public Function SetValue(ByRef currentValue As DateTime, ByVal newValue As DateTime) As Boolean
            If Compare(newValue, currentValue) <> 0 Then
                If mIsDisabled = False Then

                    Dim callingMethod As MethodBase = Runtime.GetCallingMethod

                    ' to flag this object as modified we add this modification to list
                    ' of modified properties. if this is the first modification then we
                    ' add it to list.
                    If mModifiedProperties.ContainsKey(callingMethod) = False Then
                        ' The original is stored boxed as DateTime, so later comparisons use
                        ' DateTime.CompareTo.
                        mModifiedProperties.Add(callingMethod, currentValue)
                    Else
                        Dim originalValue As IComparable = CType(mModifiedProperties(callingMethod), IComparable)
                        ' if the original value was different, but equal to the new value this
                        ' change cancels the modification record. this could be the result
                        ' of a ctrl+z of the change or someone typing the change back in
                        If Compare(newValue, originalValue) = 0 Then
                            mModifiedProperties.Remove(callingMethod)
                            ' As in the other overloads, a revert is only reported when the owner
                            ' is unmodified overall.
                            SetValue = Not mOwner.IsModified
                        End If
                    End If

                    ' set the value to the new value
                    currentValue = newValue

                    ' note that when updating we record the first change to every property
                    ' so if we do change property e then p then we will have a list of p, e
                    ' it is important that this end up in the redo stack in that order so
                    ' when the user undos the p, e is also undone. if names come before props
                    ' and we undo the name change first then the property change would fix the
                    ' name which is not what we want, when undoing we want the first change to end up on te
                    ' redo stack last
                    mModifiedEvent(mOwner, New ModifiedEventArgs(callingMethod, SetValue))
                Else
                    currentValue = newValue
                End If

                Return True
            End If
        End Function

        ''' <summary>
        ''' Double.CompareTo treats NaN as equal to NaN, so replacing NaN with NaN is no change.
        ''' Values are compared exactly, so 0.1 + 0.2 against 0.3 counts as a change.
        ''' </summary>
        Public Function SetValue(ByRef currentValue As Double, ByVal newValue As Double) As Boolean
            If Compare(newValue, currentValue) <> 0 Then
                If mIsDisabled = False Then

                    Dim callingMethod As MethodBase = Runtime.GetCallingMethod

                    ' to flag this object as modified we add this modification to list
                    ' of modified properties. if this is the first modification then we
                    ' add it to list.
                    If mModifiedProperties.ContainsKey(callingMethod) = False Then
                        mModifiedProperties.Add(callingMethod, currentValue)
                    Else
                        Dim originalValue As IComparable = CType(mModifiedProperties(callingMethod), IComparable)
                        ' if the original value was different, but equal to the new value this
                        ' change cancels the modification record. this could be the result
                        ' of a ctrl+z of the change or someone typing the change back in
                        If Compare(newValue, originalValue) = 0 Then
                            mModifiedProperties.Remove(callingMethod)
                            SetValue = Not mOwner.IsModified
                        End If
                    End If

                    ' set the value to the new value
                    currentValue = newValue

                    ' note that when updating we record the first change to every property
                    ' so if we do change property e then p then we will have a list of p, e
                    ' it is important that this end up in the redo stack in that order so
                    ' when the user undos the p, e is also undone. if names come before props
                    ' and we undo the name change first then the property change would fix the
                    ' name which is not what we want, when undoing we want the first change to end up on te
                    ' redo stack last
                    mModifiedEvent(mOwner, New ModifiedEventArgs(callingMethod, SetValue))
                Else
                    currentValue = newValue
                End If

                Return True
            End If
        End Function

        ''' <summary>
        ''' Both sides box as Short, so CompareTo applies directly without the text fallback.
        ''' </summary>
        Public Function SetValue(ByRef currentValue As Short, ByVal newValue As Short) As Boolean
            If Compare(newValue, currentValue) <> 0 Then
                If mIsDisabled = False Then

                    Dim callingMethod As MethodBase = Runtime.GetCallingMethod

                    ' to flag this object as modified we add this modification to list
                    ' of modified properties. if this is the first modification then we
                    ' add it to list.
                    If mModifiedProperties.ContainsKey(callingMethod) = False Then
                        mModifiedProperties.Add(callingMethod, currentValue)
                    Else
                        Dim originalValue As IComparable = CType(mModifiedProperties(callingMethod), IComparable)
                        ' if the original value was different, but equal to the new value this
                        ' change cancels the modification record. this could be the result
                        ' of a ctrl+z of the change or someone typing the change back in
                        If Compare(newValue, originalValue) = 0 Then
                            mModifiedProperties.Remove(callingMethod)
                            SetValue = Not mOwner.IsModified
                        End If
                    End If

                    ' set the value to the new value
                    currentValue = newValue

                    ' note that when updating we record the first change to every property
                    ' so if we do change property e then p then we will have a list of p, e
                    ' it is important that this end up in the redo stack in that order so
                    ' when the user undos the p, e is also undone. if names come before props
                    ' and we undo the name change first then the property change would fix the
                    ' name which is not what we want, when undoing we want the first change to end up on te
                    ' redo stack last
                    mModifiedEvent(mOwner, New ModifiedEventArgs(callingMethod, SetValue))
                Else
                    currentValue = newValue
                End If

                Return True
            End If
        End Function

        ''' <summary>
        ''' Both sides box as Integer, so CompareTo applies directly without the text fallback.
        ''' </summary>
        Public Function SetValue(ByRef currentValue As Integer, ByVal newValue As Integer) As Boolean
            If Compare(newValue, currentValue) <> 0 Then
                If mIsDisabled = False Then

                    Dim callingMethod As MethodBase = Runtime.GetCallingMethod

                    ' to flag this object as modified we add this modification to list
                    ' of modified properties. if this is the first modification then we
                    ' add it to list.
                    If mModifiedProperties.ContainsKey(callingMethod) = False Then
                        mModifiedProperties.Add(callingMethod, currentValue)
                    Else
                        Dim originalValue As IComparable = CType(mModifiedProperties(callingMethod), IComparable)
                        ' if the original value was different, but equal to the new value this
                        ' change cancels the modification record. this could be the result
                        ' of a ctrl+z of the change or someone typing the change back in
                        If Compare(newValue, originalValue) = 0 Then
                            mModifiedProperties.Remove(callingMethod)
                            SetValue = Not mOwner.IsModified
                        End If
                    End If

                    ' set the value to the new value
                    currentValue = newValue

                    ' note that when updating we record the first change to every property
                    ' so if we do change property e then p then we will have a list of p, e
                    ' it is important that this end up in the redo stack in that order so
                    ' when the user undos the p, e is also undone. if names come before props
                    ' and we undo the name change first then the property change would fix the
                    ' name which is not what we want, when undoing we want the first change to end up on te
                    ' redo stack last
                    mModifiedEvent(mOwner, New ModifiedEventArgs(callingMethod, SetValue))
                Else
                    currentValue = newValue
                End If

                Return True
            End If
        End Function

        ''' <summary>
        ''' Same rules as the other overloads. The event is raised at the same point, after the
        ''' assignment.
        ''' </summary>
        Public Function SetValue(ByRef currentValue As Boolean, ByVal newValue As Boolean) As Boolean
            If Compare(newValue, currentValue) <> 0 Then
                If mIsDisabled = False Then

                    Dim callingMethod As MethodBase = Runtime.GetCallingMethod

                    ' to flag this object as modified we add this modification to list
                    ' of modified properties. if this is the first modification then we
                    ' add it to list.
                    If mModifiedProperties.ContainsKey(callingMethod) = False Then
                        mModifiedProperties.Add(callingMethod, currentValue)
                    Else
                        Dim originalValue As IComparable = CType(mModifiedProperties(callingMethod), IComparable)
                        ' if the original value was different, but equal to the new value this
                        ' change cancels the modification record. this could be the result
                        ' of a ctrl+z of the change or someone typing the change back in
                        If Compare(newValue, originalValue) = 0 Then
                            mModifiedProperties.Remove(callingMethod)
                            SetValue = Not mOwner.IsModified
                        End If
                    End If

                    ' set the value to the new value
                    currentValue = newValue

                    mModifiedEvent(mOwner, New ModifiedEventArgs(callingMethod, SetValue))
                Else
                    currentValue = newValue
                End If

                Return True
            End If
        End Function

        ''' <summary>
        ''' Enum comparison uses the underlying values, and the original is stored boxed as
        ''' TriState.
        ''' </summary>
        Public Function SetValue(ByRef currentValue As TriState, ByVal newValue As TriState) As Boolean
            If Compare(newValue, currentValue) <> 0 Then
                If mIsDisabled = False Then

                    Dim callingMethod As MethodBase = Runtime.GetCallingMethod

                    ' to flag this object as modified we add this modification to list
                    ' of modified properties. if this is the first modification then we
                    ' add it to list.
                    If mModifiedProperties.ContainsKey(callingMethod) = False Then
                        mModifiedProperties.Add(callingMethod, currentValue)
                    Else
                        Dim originalValue As IComparable = CType(mModifiedProperties(callingMethod), IComparable)
                        ' if the original value was different, but equal to the new value this
                        ' change cancels the modification record. this could be the result
                        ' of a ctrl+z of the change or someone typing the change back in
                        If Compare(newValue, originalValue) = 0 Then
                            mModifiedProperties.Remove(callingMethod)
                            SetValue = Not mOwner.IsModified
                        End If
                    End If

                    ' set the value to the new value
                    currentValue = newValue

                    ' note that when updating we record the first change to every property
                    ' so if we do change property e then p then we will have a list of p, e
                    ' it is important that this end up in the redo stack in that order so
                    ' when the user undos the p, e is also undone. if names come before props
                    ' and we undo the name change first then the property change would fix the
                    ' name which is not what we want, when undoing we want the first change to end up on te
                    ' redo stack last
                    mModifiedEvent(mOwner, New ModifiedEventArgs(callingMethod, SetValue))
                Else
                    currentValue = newValue
                End If

                Return True
            End If
        End Function

        ''' <summary>
        ''' Records the change only. It does not assign the value, check the disabled flag or raise
        ''' the event; the caller does those, usually through FireModifiedEvent. isReverted is
        ''' written only on a revert, so callers should pass it in as False.
        ''' </summary>
        Public Function SetValue(ByVal priorValue As IComparable, ByVal newValue As IComparable, ByRef isReverted As Boolean) As Boolean
            If Compare(newValue, priorValue) <> 0 Then
                Dim callingMethod As MethodBase = Runtime.GetCallingMethod

                ' to flag this object as modified we add this modification to list
                ' of modified properties. if this is the first modification then we
                ' add it to list.
                If mModifiedProperties.ContainsKey(callingMethod) = False Then
                    ' priorValue is stored as given and becomes the value a later call must match
                    ' to cancel the record.
                    mModifiedProperties.Add(callingMethod, priorValue)
                Else
                    Dim nextOldValue As IComparable = CType(mModifiedProperties(callingMethod), IComparable)
                    ' if the original value was different, but equal to the new value this
                    ' change cancels the modification record. this could be the result
                    ' of a ctrl+z of the change or someone typing the change back in
                    If Compare(newValue, nextOldValue) = 0 Then
                        mModifiedProperties.Remove(callingMethod)
                        isReverted = Not mOwner.IsModified
                    End If
                End If

                Return True
            End If
        End Function

        ' some classes may need to manipulate their underlying modification tracking semantics
        ' that cannot be achieved with the use of SetValue 
        Public Sub FireModifiedEvent(ByVal isReverted As Boolean)
            ' The event key comes from Runtime.GetCallingMethod here, independent of any SetValue
            ' record.
            Dim callingMethod As MethodBase = Runtime.GetCallingMethod
            mModifiedEvent(mOwner, New ModifiedEventArgs(callingMethod, isReverted))
        End Sub
#End Region

#Region "Comparison"

        ' we only need to know if we're different or not
        ' ignore if we are greater than or less than - we are only tracking boolean equality
        Private Function Compare(ByVal value1 As IComparable, ByVal value2 As IComparable) As Integer
            ' Nothing equals only Nothing, so a single Nothing makes the values differ.
            If value1 Is Nothing AndAlso value2 Is Nothing Then
                Return 0
            ElseIf value1 Is Nothing Then
                Return 1
            ElseIf value2 Is Nothing Then
                Return -1
            ElseIf value1.GetType Is value2.GetType Then
                Return value1.CompareTo(value2)
            Else
                Return Compare(value1.ToString, value2.ToString)
            End If
        End Function
#End Region

    End Class
End Namespace
