/*
 * Declares the COM collection of WorksheetResource objects that a WorksheetActivity returns, which
 * callers can walk with foreach or search by name.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("452D469A-435B-4774-8C15-99016E4D00A7")]
    [DefaultMember("Item")]
    [TypeLibType(((short)4160))]
    public interface WorksheetResources : IEnumerable {
        
        /// <summary>
        /// DispId -4 marks the COM enumerator. The custom marshaler wraps the server's IEnumVARIANT
        /// as an IEnumerator so foreach works.
        /// </summary>
        [DispId(-4)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler" +
            ", CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11" +
            "d50a3a")]
        new IEnumerator GetEnumerator();
        
        /// <summary>
        /// Looks a worksheet resource up by its name, sent as a BSTR, and returns it as an
        /// interface pointer.
        /// </summary>
        [DispId(3)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetResource ItemByName([In()] [MarshalAs(UnmanagedType.BStr)] string Name);
    }
}
