/*
 * Represents a named cost object within a worksheet set. Its only child is the collection of
 * worksheet activities.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("FE49CE0F-6CD3-4584-84E6-9534D6C3D0A0")]
    [TypeLibType(((short)4160))]
    public interface WorksheetCostObject {
        
        [DispId(2)]
        string Name {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        /// <summary>
        /// Returns the collection that sits between cost objects and worksheet resources.
        /// </summary>
        [DispId(3)]
        WorksheetActivities WorksheetActivities {
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [TypeLibFunc(((short)64))]
            get;
        }
    }
}
