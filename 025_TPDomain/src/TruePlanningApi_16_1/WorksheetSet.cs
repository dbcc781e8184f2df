/*
 * Declares the COM view of a named worksheet set, the top of the chain down through cost objects,
 * activities and resource lines. Its name can be read and written, while its country and its
 * cost-object collection are read-only.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [ComImport, Guid("6AD50905-D257-48E3-B301-BE46CB58CDBC")]
    public interface WorksheetSet
    {
        [DispId(2)]
        string Name
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Country has no setter on this interface. WorksheetSets.New accepts a country when a set
        /// is created.
        /// </summary>
        [DispId(3)]
        Country Country
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(5)]
        WorksheetCostObjects WorksheetCostObjects
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(5)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
    }
}
