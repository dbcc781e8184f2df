Option Compare Text

Namespace Inflation

  ''' <summary>
  ''' How the cache is filled from its appropriation: the stored rates of each year, the chain of
  ''' compound rates built from the escalation rates (and back), and the composite rates.
  ''' </summary>
  Partial Public Class AppropriationRatesCache

    ''' <summary>
    ''' The compound (base-year dollars) index of a year; NaN when the cache holds no rate for it.
    ''' </summary>
    Public ReadOnly Property CompoundRate(ByVal year As Short) As Double
      Get
        If mFirstAvailableYear <= year AndAlso year <= mLastAvailableYear AndAlso mAnnualRateCount > 0 Then
          Return mAnnualCompoundRates(year - mFirstAvailableYear)
        End If
        Return Double.NaN
      End Get
    End Property

    ''' <summary>
    ''' The composite (then-year dollars) index of a year; NaN when the cache holds no rate for it.
    ''' </summary>
    Public ReadOnly Property CompositeRate(ByVal year As Short) As Double
      Get
        If mFirstAvailableYear <= year AndAlso year <= mLastAvailableYear AndAlso mAnnualRateCount > 0 Then
          Return mAnnualCompositeRates(year - mFirstAvailableYear)
        End If
        Return Double.NaN
      End Get
    End Property

    ''' <summary>
    ''' Fills the cache for the years the appropriation defines, once: stored rates, then compound
    ''' rates chained from the escalation rates around the base year (1.0 there when not stored),
    ''' then the composite rates of the appropriation's method.
    ''' </summary>
    Private Sub Initialize()
      If mIsInitialized Then Return
      mIsInitialized = True

      mBaseYear = mAppropriation.BaseYear
      mDefinedAnnualEscalation = mAppropriation.AnnualEscalation
      mInflationYearMap = New Hashtable
      For Each rates As InflationRates In mAppropriation.InflationRates
        mInflationYearMap(rates.Year) = rates
      Next
      Dim outlays As New SortedList
      For Each rates As OutlayRates In mAppropriation.OutlayRates
        Dim factors(rates.Count - 1) As Double
        For i As Integer = 0 To rates.Count - 1
          factors(i) = rates.Value(i)
        Next
        outlays(rates.Year) = factors
      Next
      mOutlayYearList = New ArrayList(outlays.Keys)
      mOutlayFactorsList = New ArrayList(outlays.Values)

      ' The defined range spans the stored years and the base year.
      mFirstDefinedYear = mBaseYear
      mLastDefinedYear = mBaseYear
      For Each year As Short In mInflationYearMap.Keys
        If mFirstDefinedYear = 0 OrElse year < mFirstDefinedYear Then mFirstDefinedYear = year
        If year > mLastDefinedYear Then mLastDefinedYear = year
      Next
      ReallocateCache(mFirstDefinedYear, mLastDefinedYear)

      Dim recalculate As Boolean = mAppropriation.CalculateCompoundRates = TriState.True
      For i As Integer = 0 To mAnnualRateCount - 1
        Dim year As Short = CShort(mFirstAvailableYear + i)
        If Not LoadStoredRates(year) AndAlso Not Double.IsNaN(mDefinedAnnualEscalation) Then
          mAnnualEscalationRates(i) = mDefinedAnnualEscalation
        End If
        If recalculate AndAlso year <> mBaseYear Then mAnnualCompoundRates(i) = Double.NaN
      Next

      If mAppropriation.CalculateCompoundRates <> TriState.False Then
        Dim baseIndex As Integer = mBaseYear - mFirstAvailableYear
        If Double.IsNaN(mAnnualCompoundRates(baseIndex)) OrElse recalculate Then mAnnualCompoundRates(baseIndex) = 1.0
        ' Forward from the base year: compound(i) = compound(i - 1) * escalation(i).
        For i As Integer = baseIndex + 1 To mAnnualRateCount - 1
          If Double.IsNaN(mAnnualCompoundRates(i)) Then
            mAnnualCompoundRates(i) = mAnnualCompoundRates(i - 1) * mAnnualEscalationRates(i)
          ElseIf Double.IsNaN(mAnnualEscalationRates(i)) AndAlso mAnnualCompoundRates(i - 1) <> 0 Then
            mAnnualEscalationRates(i) = mAnnualCompoundRates(i) / mAnnualCompoundRates(i - 1)
          End If
        Next
        ' Back from the base year: compound(i) = compound(i + 1) / escalation(i + 1).
        For i As Integer = baseIndex - 1 To 0 Step -1
          If Double.IsNaN(mAnnualCompoundRates(i)) AndAlso mAnnualEscalationRates(i + 1) <> 0 Then
            mAnnualCompoundRates(i) = mAnnualCompoundRates(i + 1) / mAnnualEscalationRates(i + 1)
          ElseIf Double.IsNaN(mAnnualEscalationRates(i + 1)) AndAlso mAnnualCompoundRates(i) <> 0 Then
            mAnnualEscalationRates(i + 1) = mAnnualCompoundRates(i + 1) / mAnnualCompoundRates(i)
          End If
        Next
      End If

      ' Composite rates: the compound rates without a method, the outlay-weighted compound rates
      ' for the outlay methods, the stored composite rates otherwise.
      For i As Integer = 0 To mAnnualRateCount - 1
        Dim year As Short = CShort(mFirstAvailableYear + i)
        Select Case mAppropriation.CompositeRatesMethod
          Case CompositeRateMethodEnum.None
            mAnnualCompositeRates(i) = mAnnualCompoundRates(i)
          Case CompositeRateMethodEnum.StandardOutlay, CompositeRateMethodEnum.ArmyOutlay
            mAnnualCompositeRates(i) = CalculateCompositeRate(mAppropriation.CompositeRatesMethod, year)
        End Select
        If Not Double.IsNaN(mAnnualCompositeRates(i)) Then mLastCompositeYear = year
      Next
    End Sub

    ''' <summary>
    ''' Puts the stored rates of year into the cache; False when the appropriation stores none for
    ''' it. A rate not stored stays NaN.
    ''' </summary>
    Private Function LoadStoredRates(ByVal year As Short) As Boolean
      Dim rates As InflationRates = TryCast(mInflationYearMap(year), InflationRates)
      If rates Is Nothing Then Return False
      Dim i As Integer = year - mFirstAvailableYear
      mAnnualEscalationRates(i) = rates.Escalation
      mAnnualCompoundRates(i) = rates.Compound
      mAnnualCompositeRates(i) = rates.Composite
      Return True
    End Function

  End Class

End Namespace
