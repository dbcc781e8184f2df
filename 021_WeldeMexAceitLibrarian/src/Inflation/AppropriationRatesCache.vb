Option Compare Text

Namespace Inflation

  ''' --------------------------------------------------------------------
  ''' <summary>
  ''' Provides a cache of calculated annual inflation rates for efficient
  ''' date conversions.
  ''' </summary>
  ''' <remarks>
  ''' Values in this cache are used only in the conversion of years and dates.
  ''' They are never stored as part of the actual <see cref="Appropriation"/>.
  ''' </remarks>
  ''' --------------------------------------------------------------------
  <Runtime.InteropServices.ComVisible(True)> _
  <Runtime.InteropServices.Guid("C94F9BBF-7B49-476B-A7DE-2010A89B51FD")> _
  Partial Public Class AppropriationRatesCache
    Implements IAppropriationRatesCache

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Initializes  a new instance of the <see cref="AppropriationRatesCache"/>
    ''' class. for the specified <paramref name="appropriation"/>.
    ''' </summary>
    ''' <param name="appropriation">The <see cref="Appropriation"/> that
    ''' defines this cache.</param>
    ''' --------------------------------------------------------------------
    Public Sub New(ByVal appropriation As Appropriation)
      Me.New(appropriation, False)
    End Sub

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Initializes  a new instance of the <see cref="AppropriationRatesCache"/>
    ''' class. for the specified <paramref name="appropriation"/> with
    ''' deferment of initialization.
    ''' </summary>
    ''' <param name="appropriation">The <see cref="Appropriation"/> that
    ''' defines this cache.</param>
    ''' <param name="deferInitialize"><c>True</c> to prevent initializing the
    ''' cache immediately.</param>
    ''' --------------------------------------------------------------------
    Public Sub New(ByVal appropriation As Appropriation, ByVal deferInitialize As Boolean)
      ' With deferInitialize True nothing is computed here. The rate arrays stay empty until
      ' Initialize, Reset or Expand runs.
      mAppropriation = appropriation

      If (deferInitialize = False) Then
        Initialize()
      End If
    End Sub

    ''' <summary>
    ''' Annual Escalation rate for a specified year.
    ''' </summary>
    ''' <param name="year">The year for which to get the escalation rate.</param>
    ''' <returns>The annual rate of escalation for the specified year.</returns>
    ''' <exception cref="InvalidOperationException">
    ''' If the requested year is outside of the bounds of the cache.
    ''' </exception>
    Private ReadOnly Property EscalationRate(ByVal year As Int16) As Double Implements IAppropriationRatesCache.EscalationRate
      Get
        ' "Array index out of range" exception occurs when using socket connections
        ' and reading in fiscal year 1900 from registry, it returns a short value of -32639 (01/08/2014)
        If (mFirstAvailableYear <= year AndAlso year <= mLastAvailableYear) Then
          ' Lookups never expand the cache, so a year outside the available range throws instead
          ' of returning a rate. The index is the year minus the first available year: first 2000
          ' and year 2003 give index 3.
          Return mAnnualEscalationRates(year - mFirstAvailableYear)
        Else
          Throw New InvalidOperationException(String.Format("There are no rates for {0}", year))
        End If
      End Get
    End Property

    ''' <summary>
    ''' Annual Compound rate for a specified year.
    ''' </summary>
    ''' <param name="year">The year for which to get the compound rate.</param>
    ''' <returns>The annual compound rate for the specified year.</returns>
    ''' <exception cref="InvalidOperationException">
    ''' If the requested year is outside of the bounds of the cache.
    ''' </exception>
    Private ReadOnly Property AnnualCompoundRate(ByVal year As Short) As Double Implements IAppropriationRatesCache.AnnualCompoundRate
      Get
        If (mFirstAvailableYear <= year AndAlso year <= mLastAvailableYear) Then
          Return mAnnualCompoundRates(year - mFirstAvailableYear)
        Else
          Throw New InvalidOperationException(String.Format("There are no rates for {0}", year))
        End If
      End Get
    End Property

    ''' <summary>
    ''' Annual Composite rate for a specified year.
    ''' </summary>
    ''' <param name="year">The year for which to get the composite rate.</param>
    ''' <returns>The annual composite rate for the specified year.</returns>
    ''' <exception cref="InvalidOperationException">
    ''' If the requested year is outside of the bounds of the cache.
    ''' </exception>
    Private ReadOnly Property AnnualCompositeRate(ByVal year As Short) As Double Implements IAppropriationRatesCache.AnnualCompositeRate
      Get
        If (mFirstAvailableYear <= year AndAlso year <= mLastAvailableYear) Then
          Return mAnnualCompositeRates(year - mFirstAvailableYear)
        Else
          Throw New InvalidOperationException(String.Format("There are no rates for {0}", year))
        End If
      End Get
    End Property


    ''' <summary>
    ''' First year with defined annual escalation rates.
    ''' </summary>
    ''' <remarks>
    ''' For an interim converting rate cache, this will return the
    ''' <see cref="AppropriationRatesCache.FirstAvailableYear"/>.
    ''' </remarks>
    Public ReadOnly Property FirstDefinedYear() As Short
      Get
        Return mFirstDefinedYear
      End Get
    End Property

    ''' <summary>
    ''' Last year with defined annual escalation rates.
    ''' </summary>
    ''' <remarks>
    ''' For an interim converting rate cache, this will return the
    ''' <see cref="AppropriationRatesCache.LastAvailableYear"/>.
    ''' </remarks>
    Public ReadOnly Property LastDefinedYear() As Short
      Get
        Return mLastDefinedYear
      End Get
    End Property

    ''' <summary>
    ''' First year with currently available annual rates.
    ''' </summary>
    Public ReadOnly Property FirstAvailableYear() As Short
      Get
        Return mFirstAvailableYear
      End Get
    End Property

    ''' <summary>
    ''' Last year with currently available annual rates.
    ''' </summary>
    Public ReadOnly Property LastAvailableYear() As Short
      Get
        Return mLastAvailableYear
      End Get
    End Property

    ''' <summary>
    ''' Indicates if the cache has been initialized.
    ''' </summary>
    ''' <remarks>
    ''' This property allows querying the initialization state of the cache.
    ''' Other members will implicitly initialize the converting rate cache
    ''' but not affect this flag.
    ''' </remarks>
    Public ReadOnly Property IsInitialized() As Boolean
      Get
        Return mIsInitialized
      End Get
    End Property

    ''' <summary>
    ''' Expands the cache to include the specified year(s).
    ''' </summary>
    ''' <param name="firstRequestedYear">The first year to include in the cache.</param>
    ''' <param name="secondRequestedYear">The second year to include in the cache.</param>
    ''' <remarks>
    ''' The cache is desinged to auto-expand as required. This method can be
    ''' used for a one-time hit to significantly increase the performance.
    '''
    ''' <para>
    ''' <paramref name="firstRequestedYear"/> and <paramref name="secondRequestedYear"/>
    ''' should be years, the appropriate year values are found within Find method (or alternate).
    ''' </para>
    ''' </remarks>
    Public Overloads Sub Expand(ByVal firstRequestedYear As Short, ByVal secondRequestedYear As Short)
      Expand(New Short() {firstRequestedYear, secondRequestedYear})
    End Sub

    ''' <summary>
    ''' Expands the cache to include the specified year(s).
    ''' </summary>
    ''' <param name="years">The year(s) to include in the cache.</param>
    ''' <remarks>
    ''' The cache is desinged to auto-expand as required. This method can be
    ''' used for a one-time hit to significantly increase the performance.
    '''
    ''' <para>
    ''' <paramref name="years"/> should be year values.
    ''' </para>
    ''' </remarks>
    Public Overloads Sub Expand(ByVal ParamArray years() As Short)
      ' Every expansion starts by calling Initialize.
      Initialize()

      Dim startYear As Short
      Dim stopYear As Short
      If (years IsNot Nothing AndAlso years.Length <> 0) Then
        For Each spendYear As Short In years
          ' Zero is treated as an unset year and is dropped once a real year is seen, so the loop
          ' yields the smallest and largest non-zero years. For example, {0, 2015, 2012} gives
          ' 2012 to 2015. If every entry is zero, both stay zero.
          If (startYear = 0 OrElse startYear > spendYear AndAlso spendYear <> 0) Then
            startYear = spendYear
          End If
          If (stopYear = 0 OrElse stopYear < spendYear AndAlso spendYear <> 0) Then
            stopYear = spendYear
          End If
        Next spendYear

        ' 04/12/2011 Incorrect inflation rate conversion
        ' 04/13/2011 If the inflation table has a constant annual rate, then
        ' any base year can be specified, and the rates extend indefinitely into
        ' both the past and future.
        ' Otherwise, the rates have been defined for only as far into the past as
        ' defined in the inflation table.
        ' Changes: Added condition for mDefinedAnnualEscalation being NaN, and
        ' we hit the first defined year, then set start year as base year.
        If Double.IsNaN(mDefinedAnnualEscalation) Then
          startYear = Math.Max(mFirstDefinedYear, startYear)
        End If
        ' End of 04/12/2011 and 04/13/2011.
      Else
        ' With no years, the cache is sized to the defined range.
        startYear = mFirstDefinedYear
        stopYear = mLastDefinedYear
      End If

      ' The number of years to add before the current first year, or zero when none are needed.
      ' For example, first available 2000 and start 1998 give 2000 - 1997 = 3, so the cache then
      ' begins at 1997, one year before the requested start.
      Dim newFirstYear As Short = Math.Max(mFirstAvailableYear - (startYear - 1), 0)
      ' The latest year any outlay window reaches, scanning from the last composite year (or the
      ' start, if later) to the requested stop. A year with five outlay factors, such as 2020,
      ' reaches 2024.
      Dim compositeStopYear As Short = GetLastOutlayYear(Math.Max(mLastCompositeYear, startYear), Math.Max(stopYear, mLastCompositeYear))
      ' The number of years to add after the current last year. Only a stop beyond the last
      ' composite year extends the cache, and then up to the end of the furthest outlay window.
      ' For example, last available 2020 and composite stop 2024 give 4.
      Dim newLastYear As Short = WeldeMex.Aceit.Util.Math.IIf( _
        stopYear > mLastCompositeYear AndAlso _
        mLastAvailableYear < compositeStopYear, _
        compositeStopYear - mLastAvailableYear, 0)

      If (newFirstYear + newLastYear) > 0 Then
        ' --- Make room for the additional years with undefined rates. ---
        Dim previousRateCount As Integer = mAnnualRateCount
        ReallocateCache(mFirstAvailableYear - newFirstYear, mLastAvailableYear + newLastYear)
        ' Must follow ReallocateCache, because the arrays need their new length first. ReDim
        ' Preserve keeps the old values at their old indices, so they are moved up by the number
        ' of years added in front to line up with their years again. For example, 2000-2010 grown
        ' to 1998-2011 moves 2000 from index 0 to index 2.
        ShiftCachedRates(newFirstYear, previousRateCount)

        ' --- Load new rates.
        For i As Integer = newFirstYear - 1 To 0 Step -1
          Dim year As Short = mFirstAvailableYear + i

          If LoadStoredRates(year) = False Then
            ' Without stored rates, the constant rate is used; it stays NaN when none is defined.
            mAnnualEscalationRates(i) = mDefinedAnnualEscalation
          End If

          ' --- Calculate compound rates.
          If (i + 1) < mAnnualRateCount Then
            Dim runningYear As Integer = (i + 1)

            ' Compound rates chain as compound(i + 1) = compound(i) * escalation(i + 1), and
            ' whichever side is missing is derived from the other. For example, compound 1.10 at i
            ' + 1 with escalation 1.02 gives 1.10 / 1.02 = 1.0784 at i.
            If Double.IsNaN(mAnnualEscalationRates(runningYear)) AndAlso mAnnualCompoundRates(i) <> 0 Then
              mAnnualEscalationRates(runningYear) = mAnnualCompoundRates(runningYear) / mAnnualCompoundRates(i)
            ElseIf Double.IsNaN(mAnnualCompoundRates(i)) AndAlso mAnnualEscalationRates(runningYear) <> 0 Then
              mAnnualCompoundRates(i) = mAnnualCompoundRates(runningYear) / mAnnualEscalationRates(runningYear)
            End If
          End If
        Next i

        ' Walks forward over the years added at the end so that each year's earlier neighbour at i
        ' - 1 is already filled.
        For i As Integer = mAnnualRateCount - newLastYear To mAnnualRateCount - 1
          Dim year As Short = mFirstAvailableYear + i

          If year > mLastDefinedYear Then

            If Double.IsNaN(mDefinedAnnualEscalation) = False Then
              ' Constant inflation rate.
              mAnnualEscalationRates(i) = mDefinedAnnualEscalation

            Else
              ' Non-constant inflation rate beyond the range of defined values.
              If Double.IsNaN(mFutureAnnualEscalation) Then
                ' The escalation of the year before the first undefined one is taken once and then
                ' reused for every later year, including in later expansions, until Reset puts it
                ' back to NaN.
                mFutureAnnualEscalation = mAnnualEscalationRates(i - 1)
              End If

              mAnnualEscalationRates(i) = mFutureAnnualEscalation

            End If

          ElseIf (LoadStoredRates(year) = False AndAlso Double.IsNaN(mDefinedAnnualEscalation) = False) Then
            mAnnualEscalationRates(i) = mDefinedAnnualEscalation
          End If

          ' --- Calculate compound rates.
          If (i > 0) Then
            Dim runningYear As Integer = (i - 1)

            If Double.IsNaN(mAnnualEscalationRates(i)) AndAlso mAnnualCompoundRates(runningYear) <> 0 Then
              mAnnualEscalationRates(i) = mAnnualCompoundRates(i) / mAnnualCompoundRates(runningYear)
            ElseIf Double.IsNaN(mAnnualCompoundRates(i)) Then
              ' The same chain run forward: 1.0784 * 1.02 = 1.10.
              mAnnualCompoundRates(i) = mAnnualEscalationRates(i) * mAnnualCompoundRates(runningYear)
            End If
          End If
        Next i

        ' --- Load new composite rates for ranged methods.
        If mOutlayYearList.Count > 0 AndAlso IsOutlayMethod(mAppropriation.CompositeRatesMethod) Then
          For i As Integer = mAnnualRateCount - 1 To 0 Step -1
            Dim year As Short = mFirstAvailableYear + i

            If Double.IsNaN(mAnnualCompositeRates(i)) Then
              mAnnualCompositeRates(i) = CalculateCompositeRate(mAppropriation.CompositeRatesMethod, year)
            End If

            If mLastCompositeYear < year AndAlso Double.IsNaN(mAnnualCompositeRates(i)) = False Then
              mLastCompositeYear = year
            End If
          Next i

          ' --- Load new composite rates for direct assignment methods.
        ElseIf mAppropriation.CompositeRatesMethod = CompositeRateMethodEnum.None Then
          For i As Integer = 0 To newFirstYear - 1
            mAnnualCompositeRates(i) = mAnnualCompoundRates(i)
          Next i

          For i As Integer = mAnnualRateCount - newLastYear To mAnnualRateCount - 1
            mAnnualCompositeRates(i) = mAnnualCompoundRates(i)
          Next i
        End If
      End If
    End Sub

    ''' <summary>
    ''' Resets the cache to pre-initialized state.
    ''' </summary>
    ''' <remarks>
    ''' Intended for internal use only.
    ''' </remarks>
    Public Sub Reset()
      Reset(False)
    End Sub

    ''' <summary>
    ''' Resets the cache to pre-initialized state.
    ''' </summary>
    ''' <param name="deferInitialize">
    ''' If <c>True</c> defers cache initialization until explicitly called.
    ''' </param>
    ''' <remarks>
    ''' Intended for internal use only.
    ''' </remarks>
    Public Sub Reset(ByVal deferInitialize As Boolean)

      ' Returns every field to its declared starting value, including NaN for the two escalation
      ' rates, so nothing from the previous rates is carried over.
      mIsInitialized = False
      mInflationYearMap = Nothing
      mOutlayYearList = Nothing
      mOutlayFactorsList = Nothing
      mBaseYear = 0
      mFirstDefinedYear = 0
      mLastDefinedYear = 0
      mFirstAvailableYear = 0
      mLastAvailableYear = 0
      mLastCompositeYear = 0
      mAnnualRateCount = 0
      mAnnualEscalationRates = Nothing
      mAnnualCompoundRates = Nothing
      mAnnualCompositeRates = Nothing
      mDefinedAnnualEscalation = Double.NaN
      mFutureAnnualEscalation = Double.NaN

      If (deferInitialize = False) Then
        Initialize()
      End If
    End Sub

    Public Function GetOutlayFactors(ByVal year As Short) As Double()
      If (mOutlayYearList Is Nothing) = False Then
        ' BinarySearch needs mOutlayYearList sorted ascending. On a miss it returns the bitwise
        ' complement of the insertion point, and one less than that picks the nearest earlier
        ' year. For example, years {2000, 2005} and 2003 give -2, then 1 - 1 = 0, the 2000
        ' factors. A year before the first entry gives -1 and Nothing.
        Dim outlayIndex As Integer = mOutlayYearList.BinarySearch(year)

        If (outlayIndex < 0) Then
          outlayIndex = (Not outlayIndex) - 1
        End If

        If (outlayIndex >= 0) Then
          Return mOutlayFactorsList(outlayIndex)
        End If
      End If

      ' Returns "Nothing" if not found.
    End Function

    Public Function CalculateCompositeRate(ByVal method As CompositeRateMethodEnum, ByVal year As Short) As Double
      Return CalculateCompositeRate(method, year, GetOutlayFactors(year))
    End Function

    Public Function CalculateCompositeRate(ByVal method As CompositeRateMethodEnum, ByVal year As Short, ByVal outlayFactors As Double()) As Double
      Dim yearIndex As Integer = year - mFirstAvailableYear

      ' The whole outlay window, from the year to the year plus the factor count minus one, must
      ' lie inside the cache. Otherwise the result is NaN rather than an index error.
      If (outlayFactors IsNot Nothing AndAlso _
        0 < outlayFactors.Length AndAlso _
        0 <= yearIndex AndAlso _
        (yearIndex + outlayFactors.Length - 1) < mAnnualRateCount) Then

        Dim compositeRate As Double = 0

        ' StandardOutlay gives 1 / sum(factor / compound), and other methods give sum(factor *
        ' compound). For example, factors {0.6, 0.4} with compounds {1.0, 1.1} give standard 1 /
        ' (0.6 + 0.3636) = 1.0377 and army 0.6 + 0.44 = 1.04.
        For i As Integer = outlayFactors.Length - 1 To 0 Step -1
          Dim annualRate As Double = mAnnualCompoundRates(yearIndex + i)

          If (Double.IsNaN(annualRate) = False) Then
            If method = CompositeRateMethodEnum.StandardOutlay Then
              compositeRate += outlayFactors(i) / annualRate
            Else
              compositeRate += outlayFactors(i) * annualRate
            End If

          Else
            ' A single unknown compound rate in the window makes the whole composite unknown.
            Return Double.NaN
          End If
        Next i

        If (compositeRate <> 0) Then
          If method = CompositeRateMethodEnum.StandardOutlay Then
            Return 1 / compositeRate
          Else
            Return compositeRate
          End If

        Else
          ' A zero sum gives NaN instead of a division by zero or a zero composite.
          Return Double.NaN
        End If

      Else
        Return Double.NaN
      End If
    End Function

    ''' <summary>
    ''' Calculates the expenditure rates of the spend year relative to the base year.
    ''' </summary>
    ''' <remarks>
    ''' Assumes the spending occurs at the begining of the spend year as
    ''' indicated in the factors array.
    ''' </remarks>
    Public Function CalculateExpenditureRates(ByVal baseYear As Short, ByVal spendYear As Short) As Double()
      Return CalculateExpenditureRates(baseYear, spendYear, GetOutlayFactors(baseYear))
    End Function

    Public Function CalculateExpenditureRates(ByVal baseYear As Short, ByVal spendYear As Short, ByVal outlayFactors As Double()) As Double()
      ' No factors for the base year means an empty result, not Nothing.
      If (outlayFactors Is Nothing OrElse outlayFactors.Length = 0) Then
        Return New Double() {}
      End If

      Dim expenditureRates As Double()
      Dim year As Short = Math.Min(spendYear, baseYear)
      Dim compositeRates As Double()
      ' The window runs from the earlier of the two years to the later one plus the outlay span.
      ' For example, base 2010, spend 2012 and three factors cover 2010 to 2014.
      Dim yearEnd As Short = Math.Max(spendYear, baseYear) + outlayFactors.Length - 1

      If (year < mFirstAvailableYear OrElse mLastAvailableYear < yearEnd) Then
        ' Expanding first covers every year read below.
        Expand(year, yearEnd)
      End If

      compositeRates = New Double(outlayFactors.Length - 1) {}

      For i As Integer = 0 To outlayFactors.Length - 1
        compositeRates(i) = CompoundRate(CShort(spendYear + i))
      Next i

      ' Spend-year compound rates are taken relative to the base year's compound rate before the
      ' outlay factors are applied.
      compositeRates = WeldeMex.Aceit.Util.Math.Divide(compositeRates, CompoundRate(baseYear))
      expenditureRates = WeldeMex.Aceit.Util.Math.Multiply(outlayFactors, compositeRates)

      Dim compositeRateEnum As CompositeRateMethodEnum = mAppropriation.CompositeRatesMethod

      If IsOutlayMethod(compositeRateEnum) = False Then
        ' Option Compare Text makes these agency comparisons case-insensitive. Methods that are
        ' not outlay methods fall back to ArmyOutlay for the two listed agencies and to
        ' StandardOutlay for all others.
        If mAppropriation.Agency = "ARMY" Or mAppropriation.Agency = "USCG" Then
          compositeRateEnum = CompositeRateMethodEnum.ArmyOutlay
        Else
          compositeRateEnum = CompositeRateMethodEnum.StandardOutlay
        End If

      End If

      If compositeRateEnum = CompositeRateMethodEnum.StandardOutlay Then
        Dim standardComposite As Double = CalculateCompositeRate(CompositeRateMethodEnum.StandardOutlay, spendYear, outlayFactors)
        Dim armyComposite As Double = CalculateCompositeRate(CompositeRateMethodEnum.ArmyOutlay, spendYear, outlayFactors)

        ' StandardOutlay results are scaled by the ratio of the standard to the army composite at
        ' the spend year, for example 1.0377 / 1.04 = 0.9978. If either composite is NaN, so is
        ' that ratio.
        Return WeldeMex.Aceit.Util.Math.Multiply(expenditureRates, standardComposite / armyComposite)

      Else
        Return expenditureRates

      End If
    End Function

#Region " MODULE METHODS "
    Private Sub ReallocateCache(ByVal firstYear As Short, ByVal lastYear As Short)
      ' Captured before the count changes, so only the newly added tail is set to NaN. ReDim
      ' Preserve keeps existing values at their indices.
      Dim previousRateCount As Short = mAnnualRateCount

      mFirstAvailableYear = firstYear
      mLastAvailableYear = lastYear
      ' The range is inclusive: 1998 to 2011 is 14 entries.
      mAnnualRateCount = (mLastAvailableYear - mFirstAvailableYear) + 1
      ReDim Preserve mAnnualEscalationRates(mAnnualRateCount - 1)
      ReDim Preserve mAnnualCompoundRates(mAnnualRateCount - 1)
      ReDim Preserve mAnnualCompositeRates(mAnnualRateCount - 1)

      For i As Integer = previousRateCount To mAnnualRateCount - 1
        mAnnualEscalationRates(i) = Double.NaN
        mAnnualCompoundRates(i) = Double.NaN
        mAnnualCompositeRates(i) = Double.NaN
      Next i
    End Sub

    Private Sub ShiftCachedRates(ByVal distance As Short, ByVal count As Integer)
      If distance > 0 AndAlso count > 0 Then
        ' Copies from the top down because source and target overlap when moving up. Copying
        ' upward from the bottom would overwrite values not yet moved.
        For i As Integer = distance + count - 1 To distance Step -1
          Dim previousIndex As Integer = i - distance

          mAnnualEscalationRates(i) = mAnnualEscalationRates(previousIndex)
          mAnnualCompoundRates(i) = mAnnualCompoundRates(previousIndex)
          mAnnualCompositeRates(i) = mAnnualCompositeRates(previousIndex)
        Next i

        ' The vacated front slots become NaN, marking those years' rates as not yet known.
        For i As Integer = 0 To distance - 1
          mAnnualEscalationRates(i) = Double.NaN
          mAnnualCompoundRates(i) = Double.NaN
          mAnnualCompositeRates(i) = Double.NaN
        Next i
      End If
    End Sub

    Private Function GetLastOutlayYear(ByVal firstYear As Short, ByVal lastYear As Short) As Short
      Dim outlays As Double()
      ' Never returns earlier than lastYear, and years without outlay factors add nothing.
      Dim compositeYear As Short = lastYear

      For year As Short = firstYear To lastYear
        outlays = GetOutlayFactors(year)
        If (outlays Is Nothing) = False Then
          compositeYear = Math.Max(compositeYear, CShort(year + (outlays.Length - 1)))
        End If
      Next year

      Return compositeYear
    End Function

    ''' <summary>
    ''' Only these two methods count as outlay methods.
    ''' </summary>
    Private Function IsOutlayMethod(ByVal method As CompositeRateMethodEnum) As Boolean
      Return method = CompositeRateMethodEnum.ArmyOutlay OrElse method = CompositeRateMethodEnum.StandardOutlay
    End Function
#End Region

#Region " PRIVATE MEMBERS "
    Private mAppropriation As Appropriation
    Private mIsInitialized As Boolean
    Private mInflationYearMap As Hashtable
    Private mOutlayYearList As ArrayList
    Private mOutlayFactorsList As ArrayList
    Private mBaseYear As Short
    Private mFirstDefinedYear As Short
    Private mLastDefinedYear As Short
    Private mFirstAvailableYear As Short
    Private mLastAvailableYear As Short
    Private mLastCompositeYear As Short
    ''' <summary>
    ''' The three rate arrays always share the length mAnnualRateCount and the index year -
    ''' mFirstAvailableYear. NaN in a slot means that rate is not known yet.
    ''' </summary>
    Private mAnnualEscalationRates As Double()
    Private mAnnualCompoundRates As Double()
    Private mAnnualCompositeRates As Double()
    Private mAnnualRateCount As Short
    ''' <summary>
    ''' NaN means no constant annual rate is defined. Any other value is used for every year without
    ''' stored rates.
    ''' </summary>
    Private mDefinedAnnualEscalation As Double = Double.NaN
    Private mFutureAnnualEscalation As Double = Double.NaN
#End Region

  End Class

End Namespace
