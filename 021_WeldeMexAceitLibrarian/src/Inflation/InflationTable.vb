' Combines a group of inflation sets that share one table name into a single table view, filtered
' to an as-of date. Values are computed lazily: each property first calls KeepCurrent with the
' level it needs, Partial for revisions and the system, fiscal and start-month values, and Full
' for appropriations and discount tables as well. Changing AsOfDate drops the loaded level to
' None, so the next property read rebuilds everything from the latest revision of each set at that
' date.
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Filtering

Namespace Inflation

  <ComVisible(True)> _
  <Guid("0ebab15c-a830-4302-b6ad-4b803a471d3a")> _
  Public Class InflationTable
    Implements IInflationTable


    ''' <summary>
    ''' Ordered levels; KeepCurrent compares them with &lt; and &gt;=, so Full covers everything
    ''' Partial loads.
    ''' </summary>
    Private Enum DataStateEnum
      None
      [Partial]
      Full
    End Enum


    Private mName As String
    ''' <summary>
    ''' Starts at Date.MaxValue with not-after (on or before), so every revision qualifies until an as-of
    ''' date is set.
    ''' </summary>
    Private mRevisionFilter As New RevisionFilter(Date.MaxValue, TemporalRelationshipEnum.After, True)
    Private mInflationSets As New InflationSetCollection

    Private mAppropriations As AppropriationCollection
    Private mDiscountTables As DiscountTableCollection

    Private mLoadedState As DataStateEnum
    ''' <summary>
    ''' mIsSystem, mIsFiscal and mStartMonth are Object so that Nothing can mean unknown or
    ''' conflicting; mConstructedIsSystem keeps the constructor's value so each rebuild can reset
    ''' from it.
    ''' </summary>
    Private mIsSystem As Object
    Private mConstructedIsSystem As Object
    Private mIsFiscal As Object
    Private mStartMonth As Object
    Private mRevisions As ICollection


    Public Sub New()
    End Sub
    Public Sub New(ByVal name As String)
      mName = name
    End Sub
    ''' <summary>
    ''' The public constructors leave mConstructedIsSystem as Nothing, so IsSystem reads Null unless
    ''' an appropriation set supplies a value.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal isSystem As Boolean)
      mName = name
      mIsSystem = isSystem
      mConstructedIsSystem = isSystem
    End Sub


    Public Property Name() As String Implements IInflationTable.Name
      Get
        Return mName
      End Get
      Set(ByVal value As String)
        mName = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the effective calendar date used for this inflation table.
    ''' </summary>
    ''' <remarks>Setting the As Of Date results in inherited properties getting updated.</remarks>
    Public Property AsOfDate() As Date Implements IInflationTable.AsOfDate
      Get
        Return mRevisionFilter.DateTime
      End Get
      Set(ByVal value As Date)
        ' Setting the same date keeps the loaded data; any other date forces a rebuild on the next
        ' read.
        If mRevisionFilter.DateTime <> value Then
          mRevisionFilter.DateTime = value
          mLoadedState = DataStateEnum.None
        End If
      End Set
    End Property

    Public ReadOnly Property InflationSets() As InflationSetCollection
      Get
        Return mInflationSets
      End Get
    End Property

    Public ReadOnly Property IsSystem() As Util.TriState Implements IInflationTable.IsSystem
      Get
        KeepCurrent(DataStateEnum.Partial)

        If TypeOf mIsSystem Is Boolean Then
          Return Util.Convert.ToTriState(DirectCast(mIsSystem, Boolean))
        Else
          Return Util.TriState.Null
        End If
      End Get
    End Property

    Public ReadOnly Property IsFiscal() As Util.TriState Implements IInflationTable.IsFiscal
      Get
        KeepCurrent(DataStateEnum.Partial)

        If TypeOf mIsFiscal Is Boolean Then
          Return Util.Convert.ToTriState(DirectCast(mIsFiscal, Boolean))
        Else
          Return Util.TriState.Null
        End If
      End Get
    End Property

    Public ReadOnly Property StartMonth() As Short Implements IInflationTable.StartMonth
      Get
        KeepCurrent(DataStateEnum.Partial)

        ' Returns 0 when no appropriation set exists or the sets disagree, since Nothing converts
        ' to 0 for Short.
        If TypeOf mStartMonth Is Short Then
          Return DirectCast(mStartMonth, Short)
        Else
          Return Nothing
        End If
      End Get
    End Property

    Public ReadOnly Property Revisions() As ICollection
      Get
        KeepCurrent(DataStateEnum.Partial)
        Return mRevisions
      End Get
    End Property

    Public ReadOnly Property Appropriations() As AppropriationCollection Implements IInflationTable.Appropriations
      Get
        KeepCurrent(DataStateEnum.Full)
        Return mAppropriations
      End Get
    End Property

    Public ReadOnly Property DiscountTables() As DiscountTableCollection
      Get
        KeepCurrent(DataStateEnum.Full)
        Return mDiscountTables
      End Get
    End Property


    ''' <summary>
    ''' Rebuilds only when the loaded level is below the requested one. Moving from Partial to Full
    ''' redoes the Partial work too, because every rebuild starts from fresh collections.
    ''' </summary>
    Private Sub KeepCurrent(ByVal desiredState As DataStateEnum)
      If mLoadedState < desiredState Then
        mLoadedState = desiredState

        ' Revisions are taken from all sets, not only those that pass the as-of filter.
        mRevisions = FilterDistinct.GetValues(mInflationSets, New RevisionProvider)

        mAppropriations = New AppropriationCollection(Me)
        mDiscountTables = New DiscountTableCollection(Me)
        mIsSystem = mConstructedIsSystem
        mIsFiscal = Nothing
        mStartMonth = Nothing

        If desiredState > DataStateEnum.None Then
          Dim isFirst As Boolean = True

          ' The first appropriation set seeds the values and each later one clears any value it
          ' disagrees with. For example, start months 10 and 10 keep 10, while 10 then 1 leaves
          ' Nothing, and Nothing stays Nothing because AreValuesConsistent fails for it. Discount
          ' sets add only discount tables, and only at Full.
          For Each currentSet As InflationSet In Me.GetDistinctInflationSets
            If TypeOf currentSet Is AppropriationSet Then
              Dim appSet As AppropriationSet = DirectCast(currentSet, AppropriationSet)

              If desiredState >= DataStateEnum.Full Then
                mAppropriations.AddRange(appSet.Appropriations)
              End If

              If isFirst Then
                isFirst = False
                mIsSystem = appSet.IsSystem
                mIsFiscal = appSet.IsFiscal
                mStartMonth = appSet.StartMonth
              Else
                If Not AreValuesConsistent(mIsSystem, appSet.IsSystem) Then
                  mIsSystem = Nothing
                End If
                If Not AreValuesConsistent(mIsFiscal, appSet.IsFiscal) Then
                  mIsFiscal = Nothing
                End If
                If Not AreValuesConsistent(mStartMonth, appSet.StartMonth) Then
                  mStartMonth = Nothing
                End If
              End If

            ElseIf TypeOf currentSet Is DiscountSet Then
              Dim discSet As DiscountSet = DirectCast(currentSet, DiscountSet)

              If desiredState >= DataStateEnum.Full Then
                mDiscountTables.AddRange(discSet.DiscountTables)
              End If

            End If
          Next
        End If

      End If
    End Sub
    ''' <summary>
    ''' Returns True only when x is IComparable and compares equal to y; a Nothing x always gives
    ''' False.
    ''' </summary>
    Private Function AreValuesConsistent(ByVal x As Object, ByVal y As Object) As Boolean
      If (TypeOf x Is IComparable) AndAlso (CType(x, IComparable).CompareTo(y) = 0) Then
        Return True
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Gets the latest revisions of each inflation set from within this inflation
    ''' table's loaded inflation sets.
    ''' </summary>
    ''' <returns>An enumerable collection of inflation sets.</returns>
    Private Function GetDistinctInflationSets() As ICollection
      ' Applies the revision filter, groups what remains by description and keeps the latest
      ' revision from each group, so a set described twice contributes only its newest qualifying
      ' copy. Groups that yield no item are skipped.
      Dim revList As New ArrayList
      Dim groups As ICollection = FilterDistinct.GetGroups(mInflationSets, mRevisionFilter, New DescriptionProvider)

      If groups IsNot Nothing Then
        Dim revProvider As New RevisionProvider
        For Each revGroup As DistinctItemGroup In groups
          Dim rev As Object = DateTimeFilterNode.GetItem(revGroup, TemporalSelectionMethodEnum.Latest, revProvider)
          If rev IsNot Nothing Then revList.Add(rev)
        Next
      End If

      Return revList
    End Function

  End Class

End Namespace
