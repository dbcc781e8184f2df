/*
 * Declares the COM interface through which managed code reaches a collection of projects.
 * Enumeration goes through the COM new-enumerator slot. The two methods each return a Project,
 * either created from a name or read from a file path.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// A collection of Project objects.
    /// </summary>
    [DefaultMember("Item")]
    [ComImport()]
    [CompilerGenerated()]
    [Guid("c1e7a8fe-ea29-4f3a-b0fc-a27f45c6bcb4")]
    public interface Projects : System.Collections.IEnumerable
    {

        /// <summary>
        /// DispId -4 is the COM new-enumerator slot. The custom marshaler wraps the IEnumVARIANT
        /// the server returns, so a managed foreach over this interface works. The new keyword
        /// hides IEnumerable.GetEnumerator so the call binds to this marshalled member.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef=typeof(EnumeratorToEnumVariantMarshaler), MarshalCookie="9EC3392E-C8CF-4173-8BD0-6C2B26A9DBC0")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// Name is required and crosses as a BSTR. The caller may omit the country and the global
        /// escalation.
        /// </summary>
        [DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Project New([In()] [MarshalAs(UnmanagedType.BStr)] string Name, [In()] [Optional()] [MarshalAs(UnmanagedType.Interface)] Country Country, [In()] [Optional()] [MarshalAs(UnmanagedType.Interface)] GlobalEscalation GlobalEscalation);

        [DispId(7)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Project Import([In()] [MarshalAs(UnmanagedType.BStr)] string filePath);
    }
}
