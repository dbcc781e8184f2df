/*
 * Names three activity types by the fixed numbers 0 to 2, the values ActivityTypes.ItemById takes
 * to pick one.
 */
namespace TruePlanningApi_16_0
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    public enum ActivityTypeEnum
    {
        Development = 0,
        OperationAndSupport = 1,
        Production = 2,
    }
}
