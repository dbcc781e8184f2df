/*
 * Declares the COM view of one resource: a writable name, a read-only Id, cost and labor totals
 * with their vector forms, and its ResourceDefinition. Every accessor is an InternalCall, which
 * the runtime routes to the COM object by its DispId, so no managed logic runs here.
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
    [Guid("70FC69F8-B498-4A0B-B74F-6D0FD9727721")]
    [ComImport()]
    public interface Resource
    {

        [DispId(2)]
        string Name
        {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            // Name is the only writable member of this interface, and the value is passed as a
            // BSTR.
            [DispId(2)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        [DispId(3)]
        string Id
        {
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// Currency marshalling carries the value as a COM CURRENCY, a 64-bit integer scaled by
        /// 10,000. For example, 1234.5678 crosses intact, but a fifth decimal place cannot be
        /// carried.
        /// </summary>
        [DispId(4)]
        decimal EstimatedCost
        {
            [DispId(4)]
            [return: MarshalAs(UnmanagedType.Currency)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(5)]
        double LaborRequirement
        {
            [DispId(5)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// The value comes back as a VARIANT (UnmanagedType.Struct) and is typed dynamic. Its
        /// element layout is known only at run time, and members on it bind late.
        /// </summary>
        [DispId(6)]
        dynamic EstimatedCostVector
        {
            [DispId(6)]
            [return: MarshalAs(UnmanagedType.Struct)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(7)]
        dynamic LaborRequirementVector
        {
            [DispId(7)]
            [return: MarshalAs(UnmanagedType.Struct)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(8)]
        ResourceDefinition Definition
        {
            [DispId(8)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }
    }
}
