namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// IWords interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Reflection.DefaultMemberAttribute("Item")]
    [System.Runtime.InteropServices.GuidAttribute("52094909-8302-4F7B-AB98-3B84D104015E")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface IWords : System.Collections.IEnumerable  
    {
        /// <summary>
        /// This uses DispId 1, unlike the -531 on CostObjects.Count. Each interface's ids come from
        /// its own type library entry and cannot be copied from one interface to another.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        int Count {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(1)]
            get;
        }
    }
}
