/*
 * Declares the COM-imported collection of global escalations returned by
 * IApplication.GlobalEscalations. A C# foreach calls GetEnumerator, whose custom marshaler wraps
 * the server's DISPID_NEWENUM enumerator as an IEnumerator. Items arrive as object and must be
 * cast to GlobalEscalation. ItemByName gives a name lookup alongside enumeration.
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
    /// GlobalEscalations interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("A62F756C-1708-4EE8-BCFE-4ACF93607E89")]
    [System.Reflection.DefaultMemberAttribute("Item")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface GlobalEscalations : System.Collections.IEnumerable  
    {

        /// <summary>
        /// Only enumeration is declared, so a GlobalEscalation for NewProject is found by
        /// enumerating and comparing Name.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// ItemByName has no DispId or MarshalAs, so its string uses default interop marshaling.
        /// For a ComImport interface the declaration order fixes the vtable slot, so it must stay
        /// after GetEnumerator. The server decides what an unknown name does.
        /// </summary>
        GlobalEscalation ItemByName(string name);
    }
}
