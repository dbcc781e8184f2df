/*
 * Exposes one COM resource: its name, its id, its cost and labor totals, the time-phased vectors
 * returned as VARIANTs, and a link to its ResourceDefinition.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Runtime.InteropServices;
    
    [ComImport, Guid("89FBBCB8-5B2C-4287-9169-A257A38CAF82")]
    public interface Resource
    {
        // Properties
        [DispId(2)]
        string Name
        {
            [DispId(2)] [return: MarshalAs(UnmanagedType.BStr)] get;
            [DispId(2)] [param: In, MarshalAs(UnmanagedType.BStr)] set;
        }

        [DispId(3)]
        string Id { [DispId(3)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(4)]
        decimal EstimatedCost { [DispId(4)] [return: MarshalAs(UnmanagedType.Currency)] get; }

        [DispId(5)]
        double LaborRequirement { [DispId(5)] get; }

        /// <summary>
        /// Struct marshaling returns the VARIANT as an object typed dynamic, so any member used on
        /// it is bound only at run time.
        /// </summary>
        [DispId(6)]
        dynamic EstimatedCostVector { [DispId(6)] [return: MarshalAs(UnmanagedType.Struct)] get; }

        [DispId(7)]
        dynamic LaborRequirementVector { [DispId(7)] [return: MarshalAs(UnmanagedType.Struct)] get; }

        [DispId(8)]
        ResourceDefinition Definition { [DispId(8)] [return: MarshalAs(UnmanagedType.Interface)] get; }
    }
}
