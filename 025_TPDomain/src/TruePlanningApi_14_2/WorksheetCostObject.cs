/*
 * COM interface for one cost object in a worksheet set, exposing its read-only name and its
 * activities collection, the middle link in the set, cost object, activity, resource chain.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_14_2
{
    [ComImport, Guid("37F2883F-E056-4CA4-8266-CF9347977415")]
    public interface WorksheetCostObject
    {
        [DispId(2)]
        string Name
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        [DispId(3)]
        WorksheetActivities WorksheetActivities
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
    }
}
