/*
 * Row wraps a native TItem and its TItemManager, letting managed code ask which row an attribute
 * is inherited from and reporting whether it still refers to shared native data. AttributeID lists
 * the numeric attribute identifiers used for row fields, with the learning and risk members
 * grouped under their own comments. Dispose(true) hands teardown to Cleanup.
 */
using System;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    public class RowBase
    {
        protected unsafe EmitMark* m_InternalRef;
    }

    public partial class Row : RowBase, IDisposable
    {
        unsafe private TItem* m_Item;
        unsafe private TItemManager* m_Items;
        /// <summary>
        /// -1 is the starting value before any ID is assigned.
        /// </summary>
        private int m_ID = -1; // permanetly changeable row ID
        [MarshalAs(UnmanagedType.U1)]
        private bool m_IsPersonal = false;

        #region RowAttributeFieldTypes
        /// <summary>
        /// Each member's number is its attribute identifier; the numbering has gaps (23, 31, 39,
        /// 52, 70, 74 to 80, 110 and 111), so casting one of those numbers gives an unnamed value.
        /// </summary>
        public enum AttributeID
        {
            WBSDesc = 1,
            CESNumber = 2,
            WBSNumber = 3,
            Appropriation = 4,
            WBSExpanAvail = 5,
            /// <summary>
            /// The fifteen category fields take consecutive values 6 to 20, so CategoryN is N + 5;
            /// Category7, for example, is 12.
            /// </summary>
            Category1 = 6,
            Category2 = 7,
            Category3 = 8,
            Category4 = 9,
            Category5 = 10,
            Category6 = 11,
            Category7 = 12,
            Category8 = 13,
            Category9 = 14,
            Category10 = 15,
            Category11 = 16,
            Category12 = 17,
            Category13 = 18,
            Category14 = 19,
            Category15 = 20,
            EditCESFlag = 21,
            UniqueID = 22,
            Equation = 24,
            FiscalYear = 25,
            Units = 26,
            MethLibrary = 27,
            Fee = 28,
            GandA = 29,
            Overhead = 30,
            Phasing = 32,
            BetaSpent = 33,
            BetaTime = 34,
            BetaPeakness = 35,
            StartDate = 36,
            FinishDate = 37,
            LeadLag = 38,

            //Learning
            LearnPriorQty = 40,
            /// <summary>
            /// The learning members run from 40 to 51 without gaps.
            /// </summary>
            LearnBuyQty = 41,
            LearnSlope = 42,
            LearnTheory = 43,
            LearnRefCostType = 44,
            LearnSharedKeyword = 45,
            LearnRate = 46,
            LearnRateSlope = 47,
            LearnCumBreak = 48,
            LearnSlopeBreak = 49,
            LearnDispBreak = 50,
            LearnQtyBreak = 51,

            /// <summary>
            /// The keyword attributes occupy 54 to 59, after the unused 52.
            /// </summary>
            PCode = 53,
            WBSKeyword = 54,
            MethodologyKeyword = 55,
            LearningKeyword = 56,
            PhasingKeyword = 57,
            AdjustmentKeyword = 58,
            SensitivityKeyword = 59,
            CERSubject = 60,
            WBSExpansion = 61,

            //Risk
            RiskForm = 62,
            RiskAdjustedSE = 63,
            RiskLow = 64,
            RiskLowPTile = 65,
            RiskHigh = 66,
            RiskHighPTile = 67,
            RiskSpread = 68,
            RiskSkew = 69,
            RiskGroupKeyword = 71,
            RiskGroupStrength = 72,
            RiskSeed = 73,
            RiskKeyword = 81,

            RowParameter = 82,
            NumericFormat = 83,
            WBSIndent = 84,
            ExternalCode = 85,
            ExternalType = 86,

            RampUp = 87,
            SteadyState = 88,
            RiskSpecification = 89,
            RiskPEPosition = 90,
            RiskModeVal = 92,
            RiskModeRelToPE = 93,
            RiskModePTile = 94,
            RiskMeanVal = 95,
            RiskMeanRelToPE = 96,
            RiskMedianVal = 97,
            RiskMedianRelToPE = 98,
            RiskLowVal = 99,
            RiskLowRelToPE = 100,
            RiskHighVal = 101,
            RiskHighRelToPE = 102,
            RiskAlpha = 103,
            RiskBeta = 104,
            /// <summary>
            /// RiskWeibullShape is declared here but numbered 91, between RiskPEPosition (90) and
            /// RiskModeVal (92), so declaration order doesn't follow numeric order in this group.
            /// </summary>
            RiskWeibullShape = 91,
            RiskWeibullScale = 105,
            RiskAdjSE = 106,
            RiskCVVal = 107,
            RiskStdDevVal = 108,
            RiskStdDevRelToPE = 109,

            RiskCDFKeyword = 112,
            RiskTruncateVal = 113,
            RiskProbOfOccurrence = 114,
            RiskDiscreteStep = 115,
            RiskAllocSpread = 116,
            RiskAllocMaxPer = 117,
            RiskDegreesOfFreedom = 118,
            RiskTruncateHighVal = 119,
            RiskIsAdditive = 120,
            RiskAllocPeakYear = 121,
            RiskDECParentSumType = 122,

            MilestonePhasing = 123,
            RiskEnabled = 124,
            AttachedDocument = 125,
            CalculationTimeIncrement = 126,
            GroupEnabled = 127,
            RiskTimePeriod = 128,
            ReportableBaseYear = 129
        }
        #endregion

        
        #region RowAccessMethods
        /// <summary>
        /// Passes the attribute number straight to the native item and returns the row it reports;
        /// AttrID is a plain int, so an AttributeID member must be cast to int before it is passed.
        /// </summary>
        unsafe public int GetInheritedAttributeRow(int AttrID)
        {
            return m_Item->GetInheritedAttributeRow(AttrID);
        }
        #endregion

        #region Properties

        /// <summary>
        /// Gets a value indicating if the class is a refrence to a live object
        /// </summary>
        public bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return !m_IsPersonal; }
        }
        #endregion
        #region IDisposible
        /// <summary>
        /// Cleanup runs only when called with true from Dispose; a call with false does nothing.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool isDisposing)
        {
            if (isDisposing)
            {
                Cleanup();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
