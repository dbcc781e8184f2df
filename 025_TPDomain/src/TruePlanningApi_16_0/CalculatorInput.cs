/*
 * Declares a COM interface for one calculator input: a read-only Name passed as a BSTR, and a
 * Value read and written as a VARIANT and surfaced as dynamic.
 */
namespace TruePlanningApi_16_0
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("6D852A5F-6C9B-41E9-B0CE-4120A70F133F")]
    [ComImportAttribute()]
    public interface CalculatorInput
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
        /// <summary>
        /// The setter passes the VARIANT In, and the value's runtime type is whatever the COM side
        /// holds.
        /// </summary>
        [DispId(7)]
        dynamic Value { [return: MarshalAs(UnmanagedType.Struct)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(7)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(7)][param: MarshalAs(UnmanagedType.Struct)][param: In] set; }
    }
}
