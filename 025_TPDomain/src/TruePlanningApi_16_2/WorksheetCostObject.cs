/*
 * Named worksheet cost object reached through WorksheetCostObjects, whose WorksheetActivities
 * property leads down to activities and from there to their resources.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Runtime.InteropServices;
    
    [ComImport, Guid("B961FA0B-FE3C-4F67-BB28-1C256168963C")]
    public interface WorksheetCostObject
    {
        // Properties
        [DispId(2)]
        string Name { [DispId(2)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(3)]
        WorksheetActivities WorksheetActivities { [DispId(3)] [return: MarshalAs(UnmanagedType.Interface)] get; }
    }
}
