' The interfaces that this part's classes implement, as their Implements clauses name them.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Filtering
Imports WeldeMex.Aceit.Util.Forms
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Workspace

Namespace Inflation

''' <summary>Implemented by Appropriation.</summary>
Public Interface IAppropriation
    ''' <summary>
    ''' Declared As DateTime here and As Date on the other interfaces below; in Visual Basic both
    ''' name System.DateTime, so every revision has one type.
    ''' </summary>
    Property Revision() As DateTime
End Interface

''' <summary>Implemented by AppropriationCache.</summary>
Public Interface IAppropriationCache
    ''' <summary>
    ''' An appropriation is looked up by an Integer code, by a String term, or by a String id whose
    ''' kind is passed ByRef as an AppropriationTypeEnum (Unknown, Code or Term); shorter overloads
    ''' leave out includeActiveTables and foundInCache.
    ''' </summary>
    Function FindAppropriation(ByVal code As Integer) As Appropriation
    Function FindAppropriation(ByVal code As Integer, ByVal includeActiveTables As Boolean) As Appropriation
    ''' <summary>
    ''' Named apart from the FindAppropriation overloads; foundInCache is ByRef, so the
    ''' implementation can hand a flag back to the caller.
    ''' </summary>
    Function FindAppropriationByCode(ByVal code As Integer, ByVal includeActiveTables As Boolean, ByRef foundInCache As Boolean) As Appropriation
    Function FindAppropriation(ByVal term As String) As Appropriation
    Function FindAppropriation(ByVal term As String, ByVal includeActiveTables As Boolean) As Appropriation
    Function FindAppropriationByTerm(ByVal term As String, ByVal includeActiveTables As Boolean, ByRef foundInCache As Boolean) As Appropriation
    Function FindAppropriation(ByVal id As String, ByRef type As AppropriationTypeEnum) As Appropriation
    Function FindAppropriation(ByVal id As String, ByRef type As AppropriationTypeEnum, ByVal includeActiveTables As Boolean) As Appropriation
    Function FindAppropriation(ByVal id As String, ByRef type As AppropriationTypeEnum, ByVal includeActiveTables As Boolean, ByRef foundInCache As Boolean) As Appropriation
    Function HasAppropriationCode(ByVal code As Integer) As Boolean
    Function HasAppropriationTerm(ByVal term As String) As Boolean
    Function HasAppropriation(ByVal id As String, ByRef type As AppropriationTypeEnum) As Boolean
    ''' <summary>
    ''' fromYear and toYear are Short, like the rates cache's year keys. method names the kind of
    ''' dollars on each side: ByToTy reads value as base-year dollars of fromYear and asks for
    ''' then-year dollars of toYear.
    ''' </summary>
    Function InflateByCode(ByVal code As Integer, ByVal value As Double, ByVal fromYear As Short, ByVal toYear As Short, ByVal method As InflationMethodEnum) As Double
    Function InflateByTerm(ByVal term As String, ByVal value As Double, ByVal fromYear As Short, ByVal toYear As Short, ByVal method As InflationMethodEnum) As Double
    Function Inflate(ByVal id As String, ByRef type As AppropriationTypeEnum, ByVal value As Double, ByVal fromYear As Short, ByVal toYear As Short, ByVal method As InflationMethodEnum) As Double
    Function Refresh() As Boolean
    Function Refresh(ByVal purge As Boolean) As Boolean
    Sub Reset()
End Interface

''' <summary>Implemented by AppropriationCollection.</summary>
Public Interface IAppropriationCollection
End Interface

''' <summary>Implemented by AppropriationRatesCache.</summary>
Public Interface IAppropriationRatesCache
    ''' <summary>
    ''' Int16 and Short are the same type, so all three properties take the year alike. In
    ''' AppropriationRatesCache compound indices chain from the base year (1.0 there when not
    ''' stored): escalations of 1.02 and 1.03 in the next two years give 1.02, then 1.02 * 1.03 =
    ''' 1.0506.
    ''' </summary>
    ReadOnly Property EscalationRate(ByVal year As Int16) As Double
    ReadOnly Property AnnualCompoundRate(ByVal year As Short) As Double
    ReadOnly Property AnnualCompositeRate(ByVal year As Short) As Double
End Interface

''' <summary>Implemented by Inflation.</summary>
Public Interface IAppropriationSet
    ReadOnly Property Library() As Library
    ReadOnly Property IsSystem() As Boolean
    Property Name() As String
    Property Source() As SourceBase
    Property Description() As String
    Property Table() As String
    Property IsFiscal() As Boolean
    Property StartMonth() As Short
    Property Revision() As Date
End Interface

''' <summary>Implemented by DiscountInflation.</summary>
Public Interface IDiscountRates
    Property Years() As Short
    ''' <summary>
    ''' Indexed by DiscountRateEnum, so callers reach the Real and the Nominal rate through one
    ''' property.
    ''' </summary>
    Property Rate(ByVal type As DiscountRateEnum) As Double
    ''' <summary>
    ''' method picks when in the year the flow is discounted (end, middle or beginning), and type
    ''' picks which of the two rates applies.
    ''' </summary>
    Function GetPresentValue(ByVal method As DiscountMethodEnum, ByVal type As DiscountRateEnum, ByVal futureValue As Double, ByVal periods As Integer) As Double
End Interface

''' <summary>Implemented by DiscountInflation.</summary>
Public Interface IDiscountRatesCollection
    ''' <summary>
    ''' Default makes this the implicit indexer, so callers can write rates(i) instead of
    ''' rates.Item(i).
    ''' </summary>
    Default ReadOnly Property Item(ByVal index As Integer) As DiscountRates
    ReadOnly Property Count() As Integer
End Interface

''' <summary>Implemented by DiscountSet.</summary>
Public Interface IDiscountSet
    ReadOnly Property Library() As Library
    ReadOnly Property IsSystem() As Boolean
    Property Name() As String
    Property Description() As String
    Property Table() As String
    Property Revision() As Date
    ReadOnly Property DiscountTables() As DiscountTableCollection
End Interface

''' <summary>Implemented by DiscountTable.</summary>
Public Interface IDiscountTable
    Property Revision() As Date
End Interface

''' <summary>Implemented by DiscountTableCollection.</summary>
Public Interface IDiscountTableCollection
End Interface

''' <summary>Implemented by InflationLibrarian.</summary>
Public Interface IInflationLibrarian
    ''' <summary>
    ''' Takes the same three parameters as IAceitLibrarian.GetDefinitions; the provider contributes
    ''' only its Libraries collection.
    ''' </summary>
    Function GetInflationSets(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As InflationSetCollection
    Function GetInflationTables(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean) As InflationTableCollection
End Interface

''' <summary>Implemented by InflationLibrary.</summary>
Public Interface IInflationLibrary
    ReadOnly Property InflationSets() As InflationSetCollection
    ReadOnly Property IsModified() As Boolean
    Property Name() As String
    ReadOnly Property Libraries() As LibraryCollection
End Interface

''' <summary>Implemented by InflationRates.</summary>
Public Interface IInflationRates
    ''' <summary>
    ''' AppropriationRatesCache copies a year's Escalation and Compound into its slots; a value left
    ''' NaN is derived around the base year. For example, compound 1.0 and escalation 1.02 at the
    ''' base year give 1.0 / 1.02 ≈ 0.980 for the year before.
    ''' </summary>
    Property Year() As Short
    Property Escalation() As Double
    Property Compound() As Double
End Interface

''' <summary>Implemented by InflationRatesCollection.</summary>
Public Interface IInflationRatesCollection
    ''' <summary>
    ''' The year is a Short, the same key the cache uses when it maps each stored InflationRates by
    ''' Year.
    ''' </summary>
    Function Find(ByVal year As Short) As InflationRates
End Interface

''' <summary>Implemented by InflationSet.</summary>
Public Interface IInflationSet
    Property Name() As String
End Interface

''' <summary>Implemented by InflationSetCollection.</summary>
Public Interface IInflationSetCollection
End Interface

''' <summary>Implemented by InflationTable.</summary>
Public Interface IInflationTable
    Property Name() As String
    Property AsOfDate() As Date
    ''' <summary>
    ''' These two are Util.TriState, not Boolean as on IAppropriationSet; the cache tests such
    ''' values against TriState.True and TriState.False separately.
    ''' </summary>
    ReadOnly Property IsSystem() As Util.TriState
    ReadOnly Property IsFiscal() As Util.TriState
    ReadOnly Property StartMonth() As Short
    ReadOnly Property Appropriations() As AppropriationCollection
End Interface

''' <summary>Implemented by InflationTableCollection.</summary>
Public Interface IInflationTableCollection
End Interface

''' <summary>Implemented by Inflation.</summary>
Public Interface IInflationTableName
    Property Value() As String
End Interface

''' <summary>Implemented by OutlayRates.</summary>
Public Interface IOutlayRates
    ''' <summary>
    ''' The cache copies each OutlayRates' Count values into an array keyed by Year in a SortedList,
    ''' so outlay years come out ascending; a later entry with the same Year replaces the earlier
    ''' one.
    ''' </summary>
    Property Year() As Short
    ReadOnly Property Count() As Integer
End Interface

''' <summary>Implemented by OutlayRates.</summary>
Public Interface IOutlayRatesCollection
End Interface

End Namespace

