namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The following enumeration specifies how input data is to be interpreted and spread over time during project duration.
    /// </summary>
    [TypeIdentifier("b1723c7e-dcb7-4e07-9a6c-8a4b0c505ddd", "TruePlanningApi_14_2.SpreadTypes")]
    public enum SpreadTypes
    {
        
        /// <summary>
        /// These numbers must match the server's, because SpreadType is read back as a plain
        /// integer.
        /// </summary>
        Cumulative = 0,
        
        Rate = 1,
        
        Total = 2,
    }
}
