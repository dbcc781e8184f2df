namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// The following enumeration specifies how input data is to be interpreted and spread over time during project duration.
    /// </summary>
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
