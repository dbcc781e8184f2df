' Models one appropriation: its scalar attributes, two child collections of inflation rates and
' outlay rates, and a rate cache that Inflate and Expend read from. Property setters hand their
' fields to a properties tracker and child edits go through an aggregates tracker; both report to
' OnModified. OnModified resets the cache when escalation, base year or composite method change,
' and defers that reset to EndUpdate while an update is open. SetXml clears everything and reloads
' it with tracking suspended, and GetUnsignedXml writes the same element layout back. Option
' Compare Text makes every string "=" here case-insensitive, including the element names in SetXml
' and the Name and Term matches in Find.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Xml

Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Xml

Namespace Inflation
''' <summary>
''' The fixed GUID gives the COM-visible class a stable class identifier across builds.
''' </summary>
<Guid("BE7DF496-6055-4804-A838-5C74691212BF")> _
<ComVisible(True)> _
Public Class Appropriation : Inherits InflationData : Implements IAppropriation : Implements IRevision
#Region "Attributes"
  Private mCode As Integer
  Private mTerm, mName As String
  Private mAgency As String
  Private mBaseYear As Short
  Private mCurrency As String
  Private mPhase As String
  ''' <summary>
  ''' UseDefault is also the default GetAttributes passes when writing this attribute and the value
  ''' SetAttributes falls back to when it is absent.
  ''' </summary>
  Private mCalculateCompoundRates As TriState = TriState.UseDefault
  Private mCompositeRatesMethod As CompositeRateMethodEnum = CompositeRateMethodEnum.DirectRates
  ''' <summary>
  ''' DateTime.MinValue stands for "no revision"; SetAttributes uses the same value when the
  ''' attribute is missing.
  ''' </summary>
  Private mRevision As DateTime = DateTime.MinValue
  Private mSourceCode, mSourceDescription As String
  Private mIsFiscal As Boolean
  Private mStartMonth As Short
  ''' <summary>
  ''' NaN marks an unset escalation; Clear and SetAttributes both return to NaN, and changing it
  ''' triggers a rate cache reset in OnModified.
  ''' </summary>
  Private mAnnualEscalation As Double = Double.NaN
#End Region

#Region "Children"
  Private mOutlayRates As New OutlayRatesCollection
  Private mInflationRates As New InflationRatesCollection
#End Region

#Region "CacheSupport"
  ''' <summary>
  ''' Rebuilt through Reset from OnModified or EndUpdate whenever a rate-affecting value changes;
  ''' Inflate and Expend read rates from it.
  ''' </summary>
  Private mRateCache As New AppropriationRatesCache(Me, True)
  ''' <summary>
  ''' Set only while an update is open and a reset was needed; EndUpdate consumes it.
  ''' </summary>
  Private mRequiresCacheReset As Boolean = False
#End Region

#Region " Private Variables "
  ''' <summary>
  ''' Each property setter passes its field ByRef to this tracker, which was given OnModified as its
  ''' callback.
  ''' </summary>
  Private mPropertiesTracker As New PropertiesTracker(Me, AddressOf Me.OnModified)
  ''' <summary>
  ''' Field initializers run in declaration order, so both child collections already exist here;
  ''' moving this line above them would hand the tracker Nothing.
  ''' </summary>
  Private mAggregatesTracker As New AggregatesTracker(Me, AddressOf Me.OnModified, mOutlayRates, mInflationRates)
  ''' <summary>
  ''' Only a GenericCollection(Of Appropriation) is ever stored here; GetOwner reads its Owner.
  ''' </summary>
  Private mCollection As GenericCollection(Of Appropriation)
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Creates an instance with no collection, as Clone does through the copy constructor.
  ''' </summary>
  Public Sub New()
    MyBase.New(Nothing)
  End Sub
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Creates a new instance of Appropriation that is not yet added to the specified collection
  ''' </summary>
  ''' <param name="collection">The collection in which the new instance 
  ''' resides</param>
  ''' <remarks>To add the new instance to the specified collection, the
  ''' Add() method of the collection must be called.</remarks>
  ''' -------------------------------------------------------------------------------------
  Public Sub New(ByVal collection As GenericCollection(Of Appropriation))
    MyBase.New(collection)
  End Sub
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Creates a new instance of Appropriation that is not yet added to the specified collection.
  ''' </summary>
  ''' <param name="collection">The collection in which the new instance 
  ''' resides</param>
  ''' <param name="appropriation">The appropriation to copy</param>
  ''' <remarks>To add the new instance to the specified collection, the
  ''' Add() method of the collection must be called.</remarks>
  ''' -------------------------------------------------------------------------------------
  Public Sub New(ByVal collection As GenericCollection(Of Appropriation), _
                           ByVal appropriation As Appropriation)
    MyBase.New(collection)
    ' The copy goes through the source's XML, so the new instance gets its own child rate objects
    ' rather than shared ones.
    Me.Copy(appropriation)
  End Sub
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Creates a new instance of Appropriation that is not yet added to the specified collection
  ''' from a workspace source.
  ''' </summary>
  ''' <param name="collection">The collection in which the new instance 
  ''' resides</param>
  ''' <param name="source">The source from which the variable
  ''' is obtained.</param>
  ''' <remarks>To add the new instance to the specified collection, the
  ''' Add() method of the collection must be called.</remarks>
  ''' -------------------------------------------------------------------------------------
  Public Sub New(ByVal collection As GenericCollection(Of Appropriation), _
                 ByVal source As Workspace.SourceBase)
    MyBase.New(collection, source)
  End Sub
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Creates a new instance of Appropriation that is not yet added to the specified collection
  ''' from its Xml representation.
  ''' </summary>
  ''' <param name="collection">The collection in which the new instance 
  ''' resides</param>
  ''' <param name="xmlString">The Xml representing the appropriation</param>
  ''' -------------------------------------------------------------------------------------
  Public Sub New(ByVal collection As GenericCollection(Of Appropriation), _
                 ByVal xmlString As String)
    MyBase.New(collection)
    ' SetXml clears and replaces every field and both child collections, so nothing set earlier
    ' survives.
    Me.SetXml(xmlString)
  End Sub
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Creates a new instance of Appropriation for a specific
  ''' appropriation set</summary>
  ''' <param name="appropriationSet">The appropriation set for which the appropriation
  ''' is created.</param>
  ''' -------------------------------------------------------------------------------------
  Public Sub New(ByVal appropriationSet As AppropriationSet)
    ' appropriationSet is dereferenced at once and must not be Nothing.
    MyBase.New(appropriationSet.Appropriations)
    ' The fields are assigned directly, bypassing the tracker, so no Modified event is raised; for
    ' a non-fiscal set StartMonth stays 0.
    If appropriationSet.IsFiscal Then
      mIsFiscal = True
      mStartMonth = appropriationSet.StartMonth
    End If
  End Sub
#End Region

#Region "Static methods for locating appropriations"
  Public Shared Function Find(ByVal appropriations As ICollection, ByVal attributes As AttributesCollection) As Appropriation
    ' A missing code attribute becomes 0, so an attributes set without a code only matches
    ' appropriations whose Code is 0.
    Return Appropriation.Find(appropriations, _
                              attributes("name"), _
                              attributes("term"), _
                              attributes("code", _
                              0, _
                              Integer.MinValue, _
                              Integer.MaxValue))
  End Function
  ''' <summary>
  ''' The first item whose name, term and code all match wins, and Nothing items are skipped. With
  ''' Option Compare Text the string tests ignore case, and in VB Nothing equals "" so an unset Name
  ''' matches an empty one. Returns Nothing when nothing matches or the collection is Nothing.
  ''' </summary>
  Public Shared Function Find(ByVal appropriations As ICollection, ByVal name As String, ByVal term As String, ByVal code As Integer) As Appropriation
    If appropriations IsNot Nothing Then
      For Each item As Appropriation In appropriations
        If item IsNot Nothing AndAlso _
        item.Name = name AndAlso _
          item.Term = term AndAlso _
          item.Code = code Then
          Return item
        End If
      Next
    End If
  End Function
  ''' <summary>
  ''' Returns the first item with this code, or Nothing when none matches.
  ''' </summary>
  Public Shared Function Find(ByVal appropriations As ICollection, ByVal code As Integer) As Appropriation
    If appropriations IsNot Nothing Then
      For Each item As Appropriation In appropriations
        If item.Code = code Then
          Return item
        End If
      Next
    End If
  End Function
  ''' <summary>
  ''' Term is compared case-insensitively; the first match wins, otherwise Nothing.
  ''' </summary>
  Public Shared Function Find(ByVal appropriations As ICollection, ByVal term As String) As Appropriation
    If appropriations IsNot Nothing Then
      For Each item As Appropriation In appropriations
        If item.Term = term Then
          Return item
        End If
      Next
    End If
  End Function
  ''' <summary>
  ''' Resolves a string id as a code or a term. With type Unknown, "42" parses and is searched as
  ''' code 42 and "FY" is searched as a term. An empty or Nothing id searches nothing and returns
  ''' Nothing. With type Code, a non-numeric id throws ArgumentException. Any other type is used as
  ''' given, so Term searches the id as a term without trying to parse it.
  ''' </summary>
  Public Shared Function Find(ByVal appropriations As ICollection, _
                              ByVal id As String, _
                              ByRef type As AppropriationTypeEnum) As Appropriation
    If appropriations IsNot Nothing Then
      Dim code As Integer = 0
      Dim result As Appropriation = Nothing
      Dim operativeType As AppropriationTypeEnum = AppropriationTypeEnum.Unknown

      If type = AppropriationTypeEnum.Unknown OrElse _
         type = AppropriationTypeEnum.Code Then
        ' Integer.TryParse leaves code at 0 on failure, but code is only used when parsing
        ' succeeded.
        If Integer.TryParse(id, code) Then
          operativeType = AppropriationTypeEnum.Code
        ElseIf type = AppropriationTypeEnum.Unknown AndAlso _
          id IsNot Nothing AndAlso _
          id.Length > 0 Then
          operativeType = AppropriationTypeEnum.Term
        ElseIf type = AppropriationTypeEnum.Code Then
          Throw New ArgumentException("Unable to parse appropriation code")
        End If
      Else
        operativeType = type
      End If

      If operativeType = AppropriationTypeEnum.Code Then
        result = Find(appropriations, code)
      ElseIf operativeType = AppropriationTypeEnum.Term Then
        result = Find(appropriations, id)
      End If

      ' The inferred type is written back to the caller whenever inference was requested, even if
      ' nothing was found. An explicit type is never changed, so a caller that passed Code still
      ' sees Code after a miss.
      If result IsNot Nothing OrElse _
         type = AppropriationTypeEnum.Unknown Then
        If type <> operativeType Then
          type = operativeType
        End If
      End If
      Return result
    End If
  End Function
#End Region

#Region "Properties"
  ''' <summary>
  ''' Like every setter below, this one never assigns its field itself; the tracker records the
  ''' change and calls OnModified.
  ''' </summary>
  Public Property Name() As String
    Get
      Return mName
    End Get
    Set(ByVal Value As String)
      mPropertiesTracker.SetValue(mName, Value)
    End Set
  End Property
  Public Property Code() As Integer
    Get
      Return mCode
    End Get
    Set(ByVal Value As Integer)
      mPropertiesTracker.SetValue(mCode, Value)
    End Set
  End Property
  Public Property Term() As String
    Get
      Return mTerm
    End Get
    Set(ByVal Value As String)
      mPropertiesTracker.SetValue(mTerm, Value)
    End Set
  End Property
  ''' <summary>
  ''' Changing BaseYear resets the rate cache, because OnModified lists it as rate-affecting.
  ''' </summary>
  Public Property BaseYear() As Short
    Get
      Return mBaseYear
    End Get
    Set(ByVal Value As Short)
      mPropertiesTracker.SetValue(mBaseYear, Value)
    End Set
  End Property
  Public Property IsFiscal() As Boolean
    Get
      Return mIsFiscal
    End Get
    Set(ByVal Value As Boolean)
      mPropertiesTracker.SetValue(mIsFiscal, Value)
    End Set
  End Property
  ''' <summary>
  ''' GetAttributes writes the start month only for fiscal appropriations, and only within 1 to 12,
  ''' so a non-fiscal start month is not persisted.
  ''' </summary>
  Public Property StartMonth() As Short
    Get
      Return mStartMonth
    End Get
    Set(ByVal Value As Short)
      mPropertiesTracker.SetValue(mStartMonth, Value)
    End Set
  End Property
  ''' <summary>
  ''' Hidden from COM, while one property serves both IAppropriation.Revision and IRevision.Value.
  ''' </summary>
  <ComVisible(False)> _
  Public Property Revision() As DateTime Implements IAppropriation.Revision, IRevision.Value
    Get
      Return mRevision
    End Get
    Set(ByVal Value As DateTime)
      mPropertiesTracker.SetValue(mRevision, Value)
    End Set
  End Property
  Public Property AnnualEscalation() As Double
    Get
      Return mAnnualEscalation
    End Get
    Set(ByVal Value As Double)
      mPropertiesTracker.SetValue(mAnnualEscalation, Value)
    End Set
  End Property
  Public Property Agency() As String
    Get
      Return mAgency
    End Get
    Set(ByVal Value As String)
      mPropertiesTracker.SetValue(mAgency, Value)
    End Set
  End Property
  Public Property Currency() As String
    Get
      Return mCurrency
    End Get
    Set(ByVal Value As String)
      mPropertiesTracker.SetValue(mCurrency, Value)
    End Set
  End Property
  Public Property SourceCode() As String
    Get
      Return mSourceCode
    End Get
    Set(ByVal Value As String)
      mPropertiesTracker.SetValue(mSourceCode, Value)
    End Set
  End Property
  Public Property SourceDescription() As String
    Get
      Return mSourceDescription
    End Get
    Set(ByVal Value As String)
      mPropertiesTracker.SetValue(mSourceDescription, Value)
    End Set
  End Property
  Public Property Phase() As String
    Get
      Return mPhase
    End Get
    Set(ByVal Value As String)
      mPropertiesTracker.SetValue(mPhase, Value)
    End Set
  End Property
  Public Property CalculateCompoundRates() As TriState
    Get
      Return mCalculateCompoundRates
    End Get
    Set(ByVal Value As TriState)
      mPropertiesTracker.SetValue(mCalculateCompoundRates, Value)
    End Set
  End Property
  ''' <summary>
  ''' Uses the tracker overload that reports acceptance and the modified state separately. The field
  ''' is stored here only after the tracker accepts the value, and then the event is fired
  ''' explicitly. This property is one of the names OnModified treats as rate-affecting.
  ''' </summary>
  Public Property CompositeRatesMethod() As CompositeRateMethodEnum
    Get
      Return mCompositeRatesMethod
    End Get
    Set(ByVal Value As CompositeRateMethodEnum)
      Dim modified As Boolean
      If mPropertiesTracker.SetValue(mCompositeRatesMethod, Value, modified) Then
        mCompositeRatesMethod = Value
        mPropertiesTracker.FireModifiedEvent(modified)
      End If
    End Set
  End Property
  ''' <summary>
  ''' Returned by reference; callers edit the live collection, and the aggregates tracker sees those
  ''' edits.
  ''' </summary>
  ReadOnly Property OutlayRates() As OutlayRatesCollection
    Get
      Return mOutlayRates
    End Get
  End Property
  ReadOnly Property InflationRates() As InflationRatesCollection
    Get
      Return mInflationRates
    End Get
  End Property
  ReadOnly Property RateCache() As AppropriationRatesCache
    Get
      Return mRateCache
    End Get
  End Property
  ''' <summary>
  ''' True if any tracked property changed or any item in either child collection changed.
  ''' </summary>
  Public Overrides ReadOnly Property IsModified() As Boolean
    Get
      Return mPropertiesTracker.HasModifiedValues OrElse mAggregatesTracker.HasModifiedItems
    End Get
  End Property
  Public ReadOnly Property IsSigned() As Boolean
    Get
      ' Any pending edit makes this False even when the stored signature would still verify, and a
      ' missing signature is never treated as signed.
      Return (Not Me.IsModified) AndAlso Me.Signature IsNot Nothing AndAlso Me.Signature.Verify(AceitLibrarian.SignatureVerificationKey)
    End Get
  End Property
#End Region

#Region "Overridden Properties"
  ''' <summary>
  ''' The setter ignores Nothing and values of any other collection type, keeping the previous
  ''' collection.
  ''' </summary>
  Public Overrides Property Collection() As System.Collections.ICollection
    Get
      Return mCollection
    End Get
    Set(ByVal value As System.Collections.ICollection)
      Dim AppropriationCollection As GenericCollection(Of Appropriation) = TryCast(value, GenericCollection(Of Appropriation))
      If AppropriationCollection IsNot Nothing Then
        mCollection = AppropriationCollection
      End If
    End Set
  End Property

  Protected Overrides ReadOnly Property PropertiesTracker() As PropertiesTracker
    Get
      Return mPropertiesTracker
    End Get
  End Property
  Protected Overrides ReadOnly Property AggregatesTracker() As AggregatesTracker
    Get
      Return mAggregatesTracker
    End Get
  End Property
#End Region

#Region " Public methods "
  Public Overrides Sub SetXml(ByVal xmlString As String)
    ' Tracking is suspended before Clear so that clearing and loading raise no Modified events.
    SuspendModificationTracking()
    Clear()
    Try
      Using elementReader As New ElementReader(xmlString)
        Do While elementReader.Read
          ' Only a root-level appropriation element supplies attributes; child rate elements are
          ' recognised only under their wrapper elements, and other elements are skipped.
          If elementReader.CurrentElement = "appropriation" AndAlso elementReader.ParentElement = String.Empty Then
            SetAttributes(elementReader.GetAttributes)
          ElseIf elementReader.CurrentElement = "inflation-rates" AndAlso elementReader.ParentElement = "inflation" Then
            mInflationRates.Add(New InflationRates(elementReader.GetAttributes))
          ElseIf elementReader.CurrentElement = "outlay-rates" AndAlso elementReader.ParentElement = "outlay-profile" Then
            mOutlayRates.Add(New OutlayRates(elementReader.GetAttributes))
          ElseIf elementReader.CurrentElement = "Signature" AndAlso _
            elementReader.ParentElement = "appropriation" Then
            ' The base receives the whole XML string to attach the signature. ReadOuterXml then
            ' moves past the signature subtree, so its inner elements are never tested by the
            ' branches above.
            MyBase.AttachSignature(xmlString)
            elementReader.ReadOuterXml()
          End If
        Loop
      End Using
    Finally
      ' Runs even when parsing throws, but the instance then keeps only what was read before the
      ' failure, because Clear already ran.
      ResumeModificationTracking()
    End Try
  End Sub

  ''' <summary>
  ''' Writes the root attributes, then an inflation wrapper and an outlay-profile wrapper, each only
  ''' when its collection has items. These are the parent/child names SetXml looks for, so its
  ''' output reloads through SetXml; no signature is written.
  ''' </summary>
  Public Overrides Function GetUnsignedXml() As String
    Dim stringWriter As New System.IO.StringWriter
    Using xmlWriter As New XmlTextWriter(stringWriter)
      xmlWriter.Formatting = Formatting.Indented
      xmlWriter.WriteStartElement("appropriation")
      Dim attributes As AttributesCollection = Me.GetAttributes()
      attributes.Write(xmlWriter)

      If mInflationRates IsNot Nothing AndAlso mInflationRates.Count > 0 Then
        xmlWriter.WriteStartElement("inflation")
        For Each inflationRates As InflationRates In mInflationRates
          xmlWriter.WriteStartElement("inflation-rates")
          Dim inflationRatesAttributes As AttributesCollection = inflationRates.GetAttributes()
          inflationRatesAttributes.Write(xmlWriter)
          xmlWriter.WriteEndElement()
        Next
        xmlWriter.WriteEndElement()
      End If

      If mOutlayRates IsNot Nothing AndAlso mOutlayRates.Count > 0 Then
        xmlWriter.WriteStartElement("outlay-profile")
        For Each outlayRates As OutlayRates In mOutlayRates
          xmlWriter.WriteStartElement("outlay-rates")
          Dim outlayRatesAttributes As AttributesCollection = outlayRates.GetAttributes()
          outlayRatesAttributes.Write(xmlWriter)
          xmlWriter.WriteEndElement()
        Next
        xmlWriter.WriteEndElement()
      End If

      xmlWriter.WriteEndElement()
      Return stringWriter.ToString
    End Using
  End Function

  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Inflates the specified dollar value from one year to another year.
  ''' </summary>
  ''' <param name="value">The amount to be inflated.</param>
  ''' <param name="fromYear">The year the amount must be inflated from.</param>
  ''' <param name="toYear">The year the amount must be inflated to.</param>
  ''' <param name="method">The method by which the conversion method is to be used to
  '''   derive escalation factor.</param>
  ''' <returns>The value of the specified amount in the output year.</returns>
  ''' -------------------------------------------------------------------------------------
  Public Function Inflate(ByVal value As Double, _
                          ByVal fromYear As Short, _
                          ByVal toYear As Short, _
                          ByVal method As InflationMethodEnum) As Double
    ' Expand runs first so the cache holds rates for both years before they are read.
    mRateCache.Expand(fromYear, toYear)
    Dim fromRate, toRate, factor As Double
    toRate = Double.NaN
    fromRate = Double.NaN
    With mRateCache
      ' Each method picks either the compound or the composite rate for each end. An unlisted
      ' method leaves both rates NaN, which the check below rejects.
      Select Case method
        Case InflationMethodEnum.ByToBy
          toRate = .CompoundRate(toYear)
          fromRate = .CompoundRate(fromYear)
        Case InflationMethodEnum.TyToBy
          toRate = .CompoundRate(toYear)
          fromRate = .CompositeRate(fromYear)
        Case InflationMethodEnum.ByToTy
          toRate = .CompositeRate(toYear)
          fromRate = .CompoundRate(fromYear)
        Case InflationMethodEnum.TyToTy
          toRate = .CompositeRate(toYear)
          fromRate = .CompositeRate(fromYear)
      End Select
    End With

    ' Example: toRate 1.10 and fromRate 1.00 give factor 1.10, so 100 becomes 110. NaN or negative
    ' rates throw as undeterminable; zero rates throw separately, because IsValidFactor accepts
    ' zero.
    If Not IsValidFactor(toRate) Then
      Throw New InflationFailureException("Cannot dermine rate for " & toYear.ToString)
    ElseIf toRate = 0 Then
      Throw New InflationFailureException("Zero rate for " & toYear.ToString)
    ElseIf Not IsValidFactor(fromRate) Then
      Throw New InflationFailureException("Cannot dermine rate for " & fromYear.ToString)
    ElseIf fromRate = 0 Then
      Throw New InflationFailureException("Zero rate for " & fromYear.ToString)
    Else
      factor = toRate / fromRate
    End If


    ' Both rates are positive by now, so the factor can be zero only if the division underflows.
    If factor <> 0 Then
      Return value * factor
    Else
      Throw New InflationFailureException("Zero inflation factor")
    End If
  End Function

  Public Function Expend(ByVal values() As Double) As Double()
    ' Spreads the values from this appropriation's own base year without inflating them.
    Return Me.Expend(values, Me.BaseYear, 0, False)
  End Function

  Public Function Expend(ByVal values() As Double, _
                         ByVal baseYear As Short) As Double()
    Return Me.Expend(values, baseYear, 0, False)
  End Function

  Public Function Expend(ByVal values() As Double, _
                         ByVal baseYear As Short, _
                         ByVal firstYear As Short, _
                         ByVal inflate As Boolean) As Double()
    ' Stays empty when every value is zero or NaN, and also for an empty input array.
    Dim results() As Double = {}
    If Not inflate Then
      ' The year span covers baseYear through baseYear + n - 1. CShort throws OverflowException if
      ' that end year exceeds Short.MaxValue.
      mRateCache.Expand(baseYear, CShort(baseYear + values.Length - 1))
    Else
      ' With inflation, the range must include both the base year and the year of every value,
      ' e.g. baseYear 2020, firstYear 2018 and 3 values give 2018 to 2020.
      mRateCache.Expand(System.Math.Min(baseYear, firstYear), CShort(System.Math.Max(baseYear, firstYear + values.Length - 1)))
    End If
    For yearIndex As Integer = 0 To values.Length - 1
      Dim value As Double = values(yearIndex)
      ' NaN and zero values are skipped entirely, so they add nothing at their year offset.
      If Not Double.IsNaN(value) AndAlso value <> 0 Then
        Dim rates() As Double
        If Not inflate Then
          ' Without inflation, every value is spread with the same outlay factors of the base
          ' year, whatever its index.
          rates = mRateCache.GetOutlayFactors(baseYear)
        Else
          Dim toYear As Short = CShort(firstYear + yearIndex)
          ' With inflation, value i belongs to year firstYear + i; its outlay factors for that
          ' year are turned into expenditure rates relative to baseYear.
          rates = mRateCache.CalculateExpenditureRates(baseYear, toYear, mRateCache.GetOutlayFactors(toYear))
        End If
        ' The rates, scaled by the value, are combined with the running results at offset
        ' yearIndex. For example, values {100, 0, 50} contribute at offsets 0 and 2 only.
        results = Math.Sum(yearIndex, results, Math.Multiply(rates, values(yearIndex)))
      End If
    Next
    Return results
  End Function

  ''' <summary>
  ''' Returns the collection's owner when it is a T. Otherwise it returns T's default: Nothing for
  ''' reference types, zero for value types.
  ''' </summary>
  Public Function GetOwner(Of T)() As T
    If mCollection IsNot Nothing Then
      Dim owner As Object = mCollection.Owner
      If TypeOf (owner) Is T Then
        Return CType(owner, T)
      End If
    End If
  End Function
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Indicates whether the specified value is a valid factor
  ''' </summary>
  ''' <param name="factor">The factor to test</param>
  ''' -------------------------------------------------------------------------------------
  Private Function IsValidFactor(ByVal factor As Double) As Boolean
    ' Rejects NaN and negatives only; zero and infinity pass, so callers must test zero
    ' themselves.
    Return (Not Double.IsNaN(factor) AndAlso factor >= 0)
  End Function
#End Region

#Region "Overridden - methods"
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Begins to update the appropriation.
  ''' </summary>
  ''' <remarks>
  ''' During an update, property change will cause the modified event to be suppresed
  ''' until the EndUpdate method is called. The ModifiedEvent will be raised once when
  ''' the EndUpdate method is called.</remarks>
  ''' -------------------------------------------------------------------------------------
  Public Overrides Sub BeginUpdate()
    ' While an update is open, IsUpdating is True and OnModified defers cache resets to EndUpdate.
    MyBase.BeginUpdate()
  End Sub
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Ends the updating of the appropriation.
  ''' </summary>
  ''' <remarks>
  ''' During an update, property change will cause the modified event to be suppresed
  ''' until the EndUpdate method is called. The ModifiedEvent will be raised once when
  ''' the EndUpdate method is called.</remarks>
  ''' -------------------------------------------------------------------------------------
  Public Overrides Sub EndUpdate(ByVal discardPendingModifications As Boolean)
    ' The cache is reset before the base EndUpdate raises the held Modified events, so their
    ' listeners read the new rates. A batch whose events are discarded keeps its edits, so it
    ' resets the cache as well.
    If mRequiresCacheReset Then
      mRequiresCacheReset = False
      mRateCache.Reset()
    End If
    MyBase.EndUpdate(discardPendingModifications)
  End Sub
#End Region

#Region "Copy methods"
  Public Sub Copy(ByVal appropriation As Appropriation)
    If appropriation IsNot Nothing Then
      ' The source is loaded from its workspace source first, so its GetXml reflects loaded
      ' content rather than a partly populated object.
      appropriation.LoadSource(False, True)
      Me.SetXml(appropriation.GetXml)
    End If
  End Sub
  Public Overrides Function Clone() As InflationData
    ' The clone belongs to no collection until a collection adds it.
    Return New Appropriation(Nothing, Me)
  End Function
#End Region

#Region "Private Methods"
  ''' -------------------------------------------------------------------------------------
  ''' <summary>
  ''' Handle the modified event
  ''' </summary>
  ''' <param name="sender">The sender of the event</param>
  ''' <param name="e">The argument describing the event</param>
  ''' <remarks>
  ''' This method adds some logic to the standard OnModified method from the IModificationSemantics
  ''' interface.  This includes making sure that the appropriation caches are reset.
  ''' </remarks>
  ''' -------------------------------------------------------------------------------------
  Protected Overrides Sub OnModified(ByVal sender As Object, ByVal e As ModifiedEventArgs)
    ' Once a reset is already pending, the checks are skipped, since EndUpdate will reset anyway.
    Dim mustReset As Boolean = False
    If Not mRequiresCacheReset Then
      ' An event with no calling method is treated as rate-affecting. So is a change to
      ' AnnualEscalation, BaseYear or CompositeRatesMethod on this instance; other property
      ' changes such as Name or Term leave the cache alone.
      If e.CallingMethod Is Nothing Then
        mustReset = True
      ElseIf sender Is Me AndAlso Me.HasMethodName(e.CallingMethod, "AnnualEscalation", "BaseYear", "CompositeRatesMethod") Then
        mustReset = True
      End If
    End If
    ' Outside an update the cache is reset at once; inside one, only the flag is set, for
    ' EndUpdate to act on.
    If mustReset AndAlso Not Me.IsUpdating Then
      mRateCache.Reset()
    ElseIf mustReset Then
      mRequiresCacheReset = True
    End If
    ' The base handler always runs, after any reset, so listeners of the event see current rates.
    MyBase.OnModified(sender, e)
  End Sub

  Protected Overrides Function OnLoadingSource(ByVal reloading As Boolean, ByVal deep As Boolean) As Boolean
    ' Always loads deep, whatever depth the caller asked for.
    Return MyBase.OnLoadingSource(reloading, True)
  End Function

  Private Function GetAttributes() As AttributesCollection
    Dim attributes As New AttributesCollection()
    attributes.Set("code", mCode, False, Integer.MinValue, Integer.MaxValue)
    attributes.Set("term", mTerm, False)
    attributes.Set("name", mName, False)
    attributes.Set("agency", mAgency, True)
    attributes.Set("base-year", mBaseYear, False, Short.MinValue, Short.MaxValue)
    attributes.Set("currency", mCurrency, True)
    attributes.Set("phase", mPhase, True)
    attributes.Set("calculate-compound-rates", mCalculateCompoundRates, True, TriState.UseDefault)
    ' DirectRates is the default SetAttributes restores, so it is written only when it differs.
    If mCompositeRatesMethod <> CompositeRateMethodEnum.DirectRates Then
      attributes.Set("composite-rates-method", CType(mCompositeRatesMethod, System.Enum), True)
    End If
    ' Fiscal attributes are written only for fiscal appropriations; SetAttributes treats a missing
    ' is-fiscal as False.
    If mIsFiscal Then
      attributes.Set("is-fiscal", mIsFiscal, True, False)
      attributes.Set("start-month", mStartMonth, False, 1S, 12S)
    End If
    attributes.Set("revision", mRevision, True)
    attributes.Set("source-code", mSourceCode, True)
    attributes.Set("source-desc", mSourceDescription, True)
    attributes.Set("annual-escalation", mAnnualEscalation, True, Double.NegativeInfinity, Double.PositiveInfinity)
    Return attributes
  End Function
  Private Sub SetAttributes(ByVal attributes As AttributesCollection)
    ' Fields are assigned directly, bypassing the tracker. A missing code or base year becomes 0.
    mCode = attributes("code", 0, Integer.MinValue, Integer.MaxValue)
    mTerm = attributes("term")
    mName = attributes("name")
    mAgency = attributes("agency")
    mBaseYear = attributes("base-year", CShort(0), Short.MinValue, Short.MaxValue)
    mCurrency = attributes("currency")
    mPhase = attributes("phase")
    mCalculateCompoundRates = attributes("calculate-compound-rates", TriState.UseDefault, False)
    mCompositeRatesMethod = CType(attributes("composite-rates-method", _
                                             CompositeRateMethodEnum.DirectRates, _
                                             True), _
                                  CompositeRateMethodEnum)
    mRevision = attributes("revision", DateTime.MinValue)
    mSourceCode = attributes("source-code")
    mSourceDescription = attributes("source-desc")
    mIsFiscal = attributes("is-fiscal", False)
    ' Start month is read only for fiscal data, defaulting to 1 and kept within 1 to 12. Otherwise
    ' it keeps the 0 that Clear left.
    If mIsFiscal Then
      mStartMonth = attributes("start-month", CShort(1), 1S, 12S)
    End If
    mAnnualEscalation = attributes("annual-escalation", Double.NaN, Double.NegativeInfinity, Double.PositiveInfinity)
  End Sub
  Private Sub Clear()
    mCode = 0
    mTerm = Nothing
    mName = Nothing
    mAgency = Nothing
    ' Assigning Nothing to a Short field stores 0.
    mBaseYear = Nothing
    mCurrency = Nothing
    mPhase = Nothing
    mCompositeRatesMethod = CompositeRateMethodEnum.DirectRates
    mRevision = DateTime.MinValue
    mSourceCode = Nothing
    mSourceDescription = Nothing
    mIsFiscal = False
    mStartMonth = Nothing
    mAnnualEscalation = Double.NaN
    mInflationRates.Clear()
    mOutlayRates.Clear()
  End Sub
  ''' <summary>
  ''' Property setters compile to methods named set_X, so the prefix is stripped before a
  ''' case-insensitive lookup, e.g. set_BaseYear is matched as BaseYear. Other methods are matched
  ''' by their full name, and the function returns False when nothing matches. method must not be
  ''' Nothing; OnModified checks this before calling.
  ''' </summary>
  Private Function HasMethodName(ByVal method As System.Reflection.MethodBase, ByVal ParamArray names() As String) As Boolean
    If method.Name.StartsWith("set_") Then
      Dim propertyName As String = method.Name.Substring(4)
      If Strings.FindCaseInsensitive(names, propertyName) >= 0 Then
        Return True
      End If
    Else
      If Strings.FindCaseInsensitive(names, method.Name) >= 0 Then
        Return True
      End If
    End If
  End Function
#End Region
End Class
End Namespace
