/*
 * Declares the COM collection of WorksheetActivity objects found under a WorksheetCostObject. A
 * caller can enumerate it or search it by activity name.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [ComImport, Guid("C22E00DC-2269-4588-8F46-E120838A8842"), DefaultMember("Item")]
    public interface WorksheetActivities : IEnumerable
    {
        /// <summary>
        /// Here the marshaler is named by its full assembly-qualified type string rather than by a
        /// typeof reference. It names the same IEnumVARIANT-to-IEnumerator adapter class.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// The search matches on the name string, the same key WorksheetCostObjects and
        /// WorksheetResources use for their ItemByName.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetActivity ItemByName([In, MarshalAs(UnmanagedType.BStr)] string Name);
    }
}
