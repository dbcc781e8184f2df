using System;

namespace TruePlanningXLDomain
{
    /// <summary>
    /// Represents a Calculator.
    /// 
    ///    Example: A Cost Object will have a Calculator called Software, which has Inputs called SLOC and ApplicationType.
    /// </summary>
    public class TPCalculatorInput
    {
        public Guid CalculatorInputId { get; set; }  //< ID for Calculator Input
        public string FamilyName { get; set; }       //< FamilyName
        public string COName { get; set; }           //< Cost Object Name
        public string InputName { get; set; }        //< Calculator Input Name: Usually UserInput or EstSize from the Input Panel
        public string CalculatorName { get; set; }   //< Name of the Calculator containing the input
        /// <summary>
        /// MinVal and MaxVal are only held here; nothing in this class checks a value against them.
        /// </summary>
        public double MinVal { get; set; }           //< Minimum allowed value for the input
        public double MaxVal { get; set; }           //< Maximum allowed value for the input
        public string ShortName { get; set; }        //< Short Name for the Calculated Input
        public string Name { get; set; }             //< Calculated Input Name
        /// <summary>
        /// HasSelection and AllowZero are ints used as 0/1 flags.
        /// </summary>
        public int HasSelection { get; set; }        //< 0 = No Selection
        //< 1 = Has Selection
        public int AllowZero { get; set; }           //< 0 = Dont allow zero
        //< 1 = Allow zero
        public int IsVisible { get; set; }           //< Only visible inputs are of interest
        public string Unit { get; set; }             //< Current selected unit
        public string CalculatorInputType { get; set; } //< Data type for Calculator Input
        public string CalculatorShortName { get; set; } //< Short name for Calculator Input
        public string CalculatorType { get; set; }   //< Calculator Type (should always be input)
        public Guid SelectionListId { get; set; }    //< Selection List ID
        public string UnitsList { get; set; }        //< Note this is a pipe separated string of the units for the given input

        /// <summary>
        /// Does an id match this object?
        /// </summary>
        /// <param name="inId">The ID to check.</param>
        public bool CheckCalcId(string inId)
        {
            // The id is four parts joined by dots in a fixed order. For example, "F", "A", "B" and
            // "C" give "F.A.B.C". A null part adds nothing, giving e.g. "F..B.C". The == test is
            // ordinal and case-sensitive.
            string testId = FamilyName + "." + COName + "." + InputName + "." + CalculatorName;
            bool res = false;

            if (inId == testId)
                res = true;

            return res;
        }
    }
}
