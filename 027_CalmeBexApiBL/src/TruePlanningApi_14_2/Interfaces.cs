/*
 * Declares minimal COM imports for an activities collection, one activity's labor requirement as a
 * double, and activity definitions with their names; each member is read-only.
 */
using System.Collections;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_14_2
{
    [ComImport]
    [DefaultMember("Item")]
    [Guid("8B93DBFD-DB24-4EF4-85F9-0EC5662597B3")]
    public interface Activities : IEnumerable
    {
        /// <summary>
        /// DispId -4 is the standard COM id for a collection's enumerator; the custom marshaler
        /// wraps the returned IEnumVARIANT as a .NET IEnumerator, and new hides
        /// IEnumerable.GetEnumerator, so foreach over Activities uses this COM version.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        new IEnumerator GetEnumerator();
    }

    [Guid("9F4E4349-5FE0-43AA-B6B4-98FCA9AB3A3D"), ComImport]
    public interface Activity
    {
        [DispId(13)]
        double LaborRequirement { [DispId(13)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
    }

    [ComImport, Guid("8A55C425-7620-48D0-9EAF-6FC1AD374868")]
    public interface ActivityDefinition
    {
        [DispId(1)]
        string Name { [DispId(1)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
    }

    [ComImport, DefaultMember("Item"), Guid("9432BA60-0793-4275-BB41-16B33573B929")]
    public interface ActivityDefinitions : IEnumerable
    {
        /// <summary>
        /// Same enumerator pattern as Activities, so definitions can be walked with foreach.
        /// </summary>
        [DispId(-4)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }
}
