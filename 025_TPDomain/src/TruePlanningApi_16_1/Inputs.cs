/*
 * Gives access to a set of inputs, either by walking all of them or by fetching one by its name.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [CompilerGenerated()]
    [Guid("8EAB611E-3D52-4A24-954A-54F663FD8E6E")]
    [ComImport()]
    [DefaultMember("Item")]
    public interface Inputs : System.Collections.IEnumerable
    {

        /// <summary>
        /// foreach uses this re-declared GetEnumerator, which carries the new-enum dispatch ID -4
        /// and a marshaler that turns the COM enumerator into a .NET one.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef=typeof(EnumeratorToEnumVariantMarshaler), MarshalCookie="9EC3392E-C8CF-4173-8BD0-6C2B26A9DBC0")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// The name goes in as a BSTR. The COM server decides what comes back for a name that
        /// matches nothing, and a failing HRESULT is raised as an exception.
        /// </summary>
        [DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Input ItemByName([In()] [MarshalAs(UnmanagedType.BStr)] string Name);
    }
}
