''' <summary>
''' The custom fields of a CER or a variable. Fields are stored as XML attributes named after these
''' members (see FieldCollection).
''' </summary>
Public Enum FieldIdEnum
    ''' <summary>No field; never stored.</summary>
    None
    FiscalYear
    ReferenceCost
    Fee
    Units
    GeneralAndAdministrative
    Overhead
    LearningSlope
    RateSlope
    Theory
    PercentSpent
    PercentTime
    Peakness
    RiskForm
    LowInterpretation
    HighInterpretation
    VerySimilarLowRange
    VerySimilarHighRange
    SimilarLowRange
    SimilarHighRange
    SomewhatDifferentLowRange
    SomewhatDifferentHighRange
    VeryDifferentLowRange
    VeryDifferentHighRange
End Enum

Namespace Inflation

    ''' <summary>How an appropriation is named: by its code or by its term.</summary>
    Public Enum AppropriationTypeEnum
        Unknown
        Code
        Term
    End Enum

    ''' <summary>How composite (weighted) rates are made from raw rates and outlay profiles.</summary>
    Public Enum CompositeRateMethodEnum
        None
        DirectRates
        StandardOutlay
        ArmyOutlay
    End Enum

    ''' <summary>
    ''' From and to which kind of dollars a value is inflated: base-year (constant) or then-year
    ''' (as spent).
    ''' </summary>
    Public Enum InflationMethodEnum
        ByToBy
        ByToTy
        TyToBy
        TyToTy
    End Enum

    ''' <summary>Whether a discount rate holds inflation (nominal) or not (real).</summary>
    Public Enum DiscountRateEnum
        Real
        Nominal
    End Enum

    ''' <summary>When in the year cash flows are discounted.</summary>
    Public Enum DiscountMethodEnum
        EndOfYear
        MiddleOfYear
        BeginningOfYear
    End Enum

End Namespace
