namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The following enumeration specifies how the time units for labor cost is interpreted.
    /// </summary>
    public enum TimeWorkedUnits
    {
        
        /// <summary>
        /// These values cross as integers, so renumbering reverses weekly and yearly hours.
        /// </summary>
        HoursPerWeek = 0,
        
        HoursPerYear = 1,
    }
}
