/*
 * Exposes the read-only description behind a resource: a display name, an internal name and the
 * ResourceTypes category, all fetched from the COM server by property getters.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("3A61F875-3846-47C3-AF2C-68C77DFC5391")]
    [TypeLibType(((short)4112))]
    public interface ResourceDefinition {
        
        [DispId(1)]
        string Name {
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        [DispId(2)]
        string InternalName {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        /// <summary>
        /// Arrives as a 32-bit integer and is read as a ResourceTypes value, so only 0, 1 and 2
        /// have names.
        /// </summary>
        [DispId(5)]
        ResourceTypes ResourceType {
            [DispId(5)]
            [TypeLibFunc(((short)64))]
            get;
        }
    }
}
