namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// The following enumerations that support the ResourceDefinition.ResourceType property.
    /// </summary>
    public enum ResourceTypes
    {

        /// <summary>
        /// These values are compared as integers with the server's, so renumbering misreads every
        /// resource.
        /// </summary>
        Labor = 0,

        Material = 1,

        OtherCost = 2,
    }
}
