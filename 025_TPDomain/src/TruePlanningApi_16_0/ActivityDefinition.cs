/*
 * COM interface describing an activity's definition, all read-only: a display name, an internal
 * name and the activity type value.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_16_0
{
    [ComImport, Guid("3FF7F0C8-69C3-48B6-9494-835C7F8937F8")]
    public interface ActivityDefinition
    {
        [DispId(1)]
        string Name { [MethodImpl(MethodImplOptions.InternalCall), DispId(1)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        /// <summary>
        /// Both names come back as BSTRs under their own dispatch IDs, and neither can be set
        /// through this interface.
        /// </summary>
        [DispId(2)]
        string InternalName
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        [DispId(5)]
        ActivityTypeEnum ActivityType
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(5)]
            get;
        }
    }
}
