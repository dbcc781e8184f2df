/*
 * Declares a COM collection of Resource objects that callers can enumerate with foreach or search
 * by an id string.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("98D0621D-50D3-439F-8A63-12F75A9FAD3D")]
    [DefaultMember("Item")]
    [TypeLibType(((short)4160))]
    public interface Resources : IEnumerable {
        
        /// <summary>
        /// This is the standard enumerator slot. The custom marshaler adapts the server's
        /// IEnumVARIANT to IEnumerator for foreach, and the flags hide the member from type-library
        /// browsers.
        /// </summary>
        [DispId(-4)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler" +
            ", CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11" +
            "d50a3a")]
        new IEnumerator GetEnumerator();
        
        /// <summary>
        /// The id is sent as a BSTR, and the COM server, not .NET code, performs the lookup.
        /// </summary>
        [DispId(2)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.Interface)]
        Resource ItemById([In()] [MarshalAs(UnmanagedType.BStr)] string Id);
    }
}
