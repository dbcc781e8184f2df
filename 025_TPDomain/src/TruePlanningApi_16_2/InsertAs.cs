namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// The following enumerations specify the placement of new nodes or new cost objects in their respective collections.
    /// </summary>
    public enum InsertAs
    {

        /// <summary>
        /// These cross to the server as integers, so renumbering changes where new items are
        /// placed.
        /// </summary>
        Child = 0,

        Sibling = 1,
    }
}
