namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The following enumeration specifies how the unit cost is interpreted.
    /// </summary>
    public enum UnitCostUnits
    {
        
        /// <summary>
        /// These values cross as integers and must keep the server's numbering.
        /// </summary>
        CurrencyPerHour = 0,
        
        CurrencyPerYear = 1,
    }
}
