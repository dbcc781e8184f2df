/*
 * COM collection of Resource objects that .NET code can walk with foreach or query by id.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    
    [ComImport, DefaultMember("Item"), Guid("5526C50C-0663-4773-B7F7-42305D7F6791")]
    public interface Resources : IEnumerable
    {
        // Methods
        [DispId(-4)] [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();

        /// <summary>
        /// The custom marshaler turns the dispatch ID -4 enumerator above into an IEnumerator,
        /// while ItemById fetches a single Resource by its Id string.
        /// </summary>
        [DispId(2)] [return: MarshalAs(UnmanagedType.Interface)]
        Resource ItemById([MarshalAs(UnmanagedType.BStr), In] string Id);
    }
}
