/*
 * Describes one resource through COM: a renamable name, a read-only id, the estimated cost and
 * labor requirement both as single totals and as vectors, and the ResourceDefinition behind it.
 * Every value is fetched from the COM server by a getter; Name is the only property that can be
 * set.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Members bind to COM vtable slots in declaration order, so reordering, inserting or removing
    /// members here would make calls land on the wrong server method.
    /// </summary>
    [ComImport()]
    [Guid("C05F6FC2-703E-4AF2-94A7-4C0A806BBA86")]
    [TypeLibType(((short)4112))]
    public interface Resource {
        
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
        
        [DispId(3)]
        string Id {
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        /// <summary>
        /// Marshaled as a COM CURRENCY, which is a 64-bit integer scaled by 10,000. For example,
        /// 1234.5678 travels as 12345678, and digits past the fourth decimal place cannot be
        /// carried.
        /// </summary>
        [DispId(4)]
        decimal EstimatedCost {
            [DispId(4)]
            [return: MarshalAs(UnmanagedType.Currency)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        [DispId(5)]
        double LaborRequirement {
            [DispId(5)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        /// <summary>
        /// Returned as a VARIANT and exposed as dynamic, so its shape is only known at run time and
        /// anything called on it is bound late.
        /// </summary>
        [DispId(6)]
        dynamic EstimatedCostVector {
            [DispId(6)]
            [return: MarshalAs(UnmanagedType.Struct)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        [DispId(7)]
        dynamic LaborRequirementVector {
            [DispId(7)]
            [return: MarshalAs(UnmanagedType.Struct)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        /// <summary>
        /// Returned as a COM interface pointer. Its ResourceType tells labor, material and
        /// other-cost resources apart.
        /// </summary>
        [DispId(8)]
        ResourceDefinition Definition {
            [DispId(8)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [TypeLibFunc(((short)64))]
            get;
        }
    }
}
