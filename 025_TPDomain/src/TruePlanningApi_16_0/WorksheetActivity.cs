/*
 * Represents one activity inside a worksheet cost object: a read-only name, a multiplier that can
 * be read and changed, and the collection of resources assigned to the activity.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("66F339C2-A110-4AE7-9BD2-1419C798D18F")]
    [TypeLibType(((short)4160))]
    public interface WorksheetActivity {
        
        [DispId(2)]
        string Name {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        /// <summary>
        /// Both get and set call into the COM server; this interface keeps no copy of the value.
        /// </summary>
        [DispId(3)]
        double Multiplier {
            [DispId(3)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(3)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// Leads one level down the worksheet tree, which runs from set to cost object to activity
        /// to resource.
        /// </summary>
        [DispId(4)]
        WorksheetResources WorksheetResources {
            [DispId(4)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [TypeLibFunc(((short)64))]
            get;
        }
    }
}
