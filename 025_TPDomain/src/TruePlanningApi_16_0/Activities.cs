/*
 * Wraps the COM collection of activities in the 16.0 API, which callers can enumerate or search
 * either by an activity's Id string or by its name.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_16_0
{
    [ComImport, Guid("695FA4D2-2A7E-4946-9381-75B4AF0FE9F7"), DefaultMember("Item")]
    public interface Activities : IEnumerable
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// ItemById matches against Activity.Id, which has no setter, so it gives a key this
        /// interface cannot change, unlike Name. Both lookups take their argument as a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Activity ItemById([In, MarshalAs(UnmanagedType.BStr)] string Id);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Activity ItemByName([In, MarshalAs(UnmanagedType.BStr)] string Name);
    }
}
