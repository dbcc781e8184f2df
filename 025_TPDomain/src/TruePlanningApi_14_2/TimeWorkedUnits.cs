namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The following enumeration specifies how the time units for labor cost is interpreted.
    /// </summary>
    [TypeIdentifier("b1723c7e-dcb7-4e07-9a6c-8a4b0c505ddd", "TruePlanningApi_14_2.TimeWorkedUnits")]
    public enum TimeWorkedUnits
    {
        
        /// <summary>
        /// These values cross as integers, so renumbering reverses weekly and yearly hours.
        /// </summary>
        HoursPerWeek = 0,
        
        HoursPerYear = 1,
    }
}
