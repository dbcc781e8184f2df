namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// Collection of a worksheet activity's resources. The Guid must equal the COM interface ID.
    /// </summary>
    [ComImport, Guid("60A7A3EC-5A24-4563-A5D4-7CAA4C90F2DE"), DefaultMember("Item")]
    public interface WorksheetResources : IEnumerable
    {
        /// <summary>
        /// DispId -4 is the enumerator slot. The marshaler exposes IEnumVARIANT as an IEnumerator
        /// for foreach.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetResource ItemByName([In, MarshalAs(UnmanagedType.BStr)] string Name);
    }
}
