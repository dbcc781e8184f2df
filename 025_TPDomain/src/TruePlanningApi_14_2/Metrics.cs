/*
 * Wraps the COM collection of metrics so callers can enumerate Metric objects or fetch one by a
 * name string.
 */
namespace TruePlanningApi_14_2
{
    using System;
    using System.Runtime.InteropServices;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.Versioning;
    using System.Runtime.InteropServices.CustomMarshalers;
    using System.Runtime.CompilerServices;
    
    
    [ComImport()]
    [DefaultMember("Item")]
    [CompilerGenerated()]
    [Guid("B3261742-3AA7-4C01-8366-4BB58CF1E821")]
    public interface Metrics : System.Collections.IEnumerable
    {
        
        /// <summary>
        /// Enumeration uses DispId -4 and the custom marshaler, which converts the returned
        /// IEnumVARIANT so foreach works over the collection.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef=typeof(EnumeratorToEnumVariantMarshaler), MarshalCookie="9EC3392E-C8CF-4173-8BD0-6C2B26A9DBC0")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        Metric ItemByName(string name);
    }
}
