/*
 * Declares the COM collection of Resource objects. A caller reads it either by enumerating it or
 * by looking one up by its Id string.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [ComImport()]
    [DefaultMember("Item")]
    [CompilerGenerated()]
    [Guid("C2C0207E-140F-4831-BB7D-1AA54A9DD4D5")]
    public interface Resources : System.Collections.IEnumerable
    {

        /// <summary>
        /// This uses the same new-enumerator pattern as the other collections: DispId -4, with a
        /// marshaler that adapts IEnumVARIANT to IEnumerator.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef=typeof(EnumeratorToEnumVariantMarshaler), MarshalCookie="9EC3392E-C8CF-4173-8BD0-6C2B26A9DBC0")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// The lookup key is the Id string, the value Resource.Id returns, not the resource name.
        /// </summary>
        [DispId(2)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Resource ItemById([In()] [MarshalAs(UnmanagedType.BStr)] string Id);
    }
}
