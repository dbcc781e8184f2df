namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// Collection of calculators with indexed access and a count, unlike the name-lookup
    /// collections.
    /// </summary>
    [ComImport, Guid("5AD90943-2D05-44C3-AD13-CB73BF74521F")]
    public interface calculators : IEnumerable
    {
        /// <summary>
        /// DispId 0 makes this indexer the COM default member. The index base is set by the COM
        /// object.
        /// </summary>
        [DispId(0)]
        Calculator this[[In] int Index] { [MethodImpl(MethodImplOptions.InternalCall), DispId(0)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        [DispId(-531)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall), DispId(-531)] get; }
        /// <summary>
        /// DispId -4 is the enumerator slot, wrapped as an IEnumerator for foreach.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }
}
