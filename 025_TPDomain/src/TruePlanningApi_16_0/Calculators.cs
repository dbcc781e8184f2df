/*
 * Declares the COM collection of Calculator objects as a .NET interface, so callers can read its
 * size, fetch one entry by integer position, or walk every entry with foreach.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("BCA631CC-D047-44D7-A81F-ADF9C14E22B1")]
    [TypeLibType(((short)4160))]
    public interface calculators : IEnumerable {
        
        /// <summary>
        /// DispId 0 is the COM default member, so late-bound clients reach this indexer without
        /// naming it.
        /// </summary>
        [DispId(0)]
        Calculator this[[In()] int Index] {
            [DispId(0)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        
        [DispId(-531)]
        int Count {
            [DispId(-531)]
            get;
        }
        
        /// <summary>
        /// DispId -4 is the standard COM enumerator slot. The custom marshaler wraps the returned
        /// IEnumVARIANT as an IEnumerator, which is what lets foreach walk the collection.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler" +
            ", CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11" +
            "d50a3a")]
        new IEnumerator GetEnumerator();
    }
}
