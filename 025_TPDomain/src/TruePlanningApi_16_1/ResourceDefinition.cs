/*
 * Declares a read-only COM view of a resource's definition: a display name, an internal name and a
 * resource type, each read through its own getter that the runtime forwards to the COM object.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [CompilerGenerated()]
    [Guid("1DA13D65-D1A2-4BF9-94D3-E143FBAE5F0C")]
    [ComImport()]
    public interface ResourceDefinition
    {

        [DispId(1)]
        string Name
        {
            // Each getter repeats its property's DispId, so late-bound and early-bound calls reach
            // the same COM property.
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(2)]
        string InternalName
        {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// The server sends an integer. Values outside 0 to 2 still convert but match no named
        /// ResourceTypes member.
        /// </summary>
        [DispId(5)]
        ResourceTypes ResourceType
        {
            [DispId(5)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }
    }
}
