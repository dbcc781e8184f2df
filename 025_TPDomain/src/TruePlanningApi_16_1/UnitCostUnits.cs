namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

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
