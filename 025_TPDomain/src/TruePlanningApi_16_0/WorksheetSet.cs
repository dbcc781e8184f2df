/*
 * Represents a named worksheet set. It is tied to a Country and holds the worksheet cost objects
 * at the top of the hierarchy that runs from set to cost object to activity to resource.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("35BE49B9-CD36-48B7-95FE-4074994052B0")]
    [TypeLibType(((short)4160))]
    public interface WorksheetSet {
        
        /// <summary>
        /// The only writable property on the set; a rename is sent to the COM server as a BSTR.
        /// </summary>
        [DispId(2)]
        string Name {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(2)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// Read-only here; a country can be passed in when the set is created through
        /// WorksheetSets.New.
        /// </summary>
        [DispId(3)]
        Country Country {
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        /// <summary>
        /// The entry point for walking down to activities and resources.
        /// </summary>
        [DispId(5)]
        WorksheetCostObjects WorksheetCostObjects {
            [DispId(5)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [TypeLibFunc(((short)64))]
            get;
        }
    }
}
