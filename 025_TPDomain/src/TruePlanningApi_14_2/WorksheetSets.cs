/*
 * Wraps the COM collection of worksheet sets, letting callers enumerate the sets, find one by
 * name, or create a new one whose cost objects then lead down through activities to resources.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_14_2
{
    [ComImport, DefaultMember("Item"), Guid("D09DA7CB-F929-4084-86ED-806FD5BAE06B")]
    public interface WorksheetSets : IEnumerable
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetSet ItemByName([In, MarshalAs(UnmanagedType.BStr)] string Name);
        /// <summary>
        /// All three arguments of New are optional. Name is typed object and marshalled as a
        /// VARIANT, so it can be left out, while Country and Escalation are passed as COM interface
        /// pointers.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(5)]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetSet New([Optional, In, MarshalAs(UnmanagedType.Struct)] object Name, [Optional, In, MarshalAs(UnmanagedType.Interface)] Country Country, [Optional, In, MarshalAs(UnmanagedType.Interface)] Escalation Escalation);
    }
}
