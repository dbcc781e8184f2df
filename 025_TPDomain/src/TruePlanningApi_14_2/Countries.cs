/*
 * Declares the COM countries collection, which callers can only enumerate or search by name; each
 * result is a Country interface. The name passes to the server as a BSTR, and the match is made
 * there.
 */
namespace TruePlanningApi_14_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// Countries interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("AC2E98C5-2D19-456C-849A-6BC69A6DE7C8")]
    [System.Reflection.DefaultMemberAttribute("Item")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Countries : System.Collections.IEnumerable  
    {

        /// <summary>
        /// A foreach over Countries calls this member. The server's enumerator comes back through
        /// the custom marshaler and yields each item as an object, which must be cast to Country.
        /// Because the interface declares no Count, a loop ends only when the enumerator runs out.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// Countries has no indexer or Count here, so look a country up by name or enumerate the
        /// collection.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        Country ItemByName([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name);
    }
}
