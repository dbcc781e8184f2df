/*
 * Wraps the COM collection of activity definitions, which offers only enumeration, with no lookup
 * by name or index, so callers find a definition by iterating.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_16_0
{
    [ComImport, Guid("B709AEF7-FFAF-4A92-8E1A-5F3D7A1A6430"), DefaultMember("Item")]
    public interface ActivityDefinitions : IEnumerable
    {
        /// <summary>
        /// Dispatch ID -4 is the COM new-enumerator member.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }
}
