/*
 * COM interface for one activity in the 16.0 API. Callers can rename it and set its planned start
 * and end dates. Its id, calculated dates, estimated cost and labor requirement are read-only. Its
 * resources and its definition are reached through child COM objects.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_16_0
{
    [ComImport, Guid("E33F42B4-6E75-4BE5-8628-5BF2721599E0")]
    public interface Activity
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
        [DispId(3)]
        string Id { [MethodImpl(MethodImplOptions.InternalCall), DispId(3)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        /// <summary>
        /// StartDate and EndDate are the dates callers can write; the calculated dates below have
        /// no setters. Each DateTime crosses COM as an OLE Automation DATE.
        /// </summary>
        [DispId(9)]
        DateTime StartDate
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(9)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(9)]
            [param: In]
            set;
        }

        [DispId(10)]
        DateTime EndDate
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(10)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(10)]
            [param: In]
            set;
        }

        [DispId(11)]
        DateTime CalculatedStartDate
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(11)]
            get;
        }

        [DispId(12)]
        DateTime CalculatedEndDate
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(12)]
            get;
        }

        /// <summary>
        /// Resources and Definition come back as COM interface pointers that the runtime wraps,
        /// giving access to the activity's resources and to the definition that holds its type.
        /// </summary>
        [DispId(16)]
        Resources Resources
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(16)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(17)]
        ActivityDefinition Definition
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(17)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        /// <summary>
        /// EstimatedCost is read-only and read through dispatch ID 14.
        /// </summary>
        [DispId(14)]
        double EstimatedCost { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(14)] get; }
        double LaborRequirement { get; }
    }
}
