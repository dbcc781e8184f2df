/*
 * Wraps the COM collection of cost objects held by a worksheet set, offering enumeration and
 * lookup of a single cost object by its name.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_14_2
{
    [ComImport, Guid("BD16ECF7-CF74-45B3-AE32-0A735EE64768"), DefaultMember("Item")]
    public interface WorksheetCostObjects : IEnumerable
    {
        /// <summary>
        /// As with the other worksheet collections, dispatch ID -4 returns the COM enumerator,
        /// which the custom marshaler converts so foreach works on the .NET side.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// The name travels as a BSTR and the result comes back as a COM interface pointer that the
        /// runtime wraps for .NET callers.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetCostObject ItemByName([In, MarshalAs(UnmanagedType.BStr)] string Name);
    }
}
