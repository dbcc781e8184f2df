namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The following enumeration specifies how the unit cost is interpreted.
    /// </summary>
    [TypeIdentifier("b1723c7e-dcb7-4e07-9a6c-8a4b0c505ddd", "TruePlanningApi_14_2.UnitCostUnits")]
    public enum UnitCostUnits
    {
        
        /// <summary>
        /// These values cross as integers and must keep the server's numbering.
        /// </summary>
        CurrencyPerHour = 0,
        
        CurrencyPerYear = 1,
    }
}
