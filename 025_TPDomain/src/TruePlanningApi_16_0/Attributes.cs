/*
 * Declares a COM collection of Attribute objects that can be walked with foreach and extended by
 * name.
 */
namespace TruePlanningApi_16_0
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("060E4F4F-42F8-465D-9966-130EA239A15E")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface Attributes : IEnumerable
    {
        /// <summary>
        /// DispId -4 together with EnumeratorToEnumVariantMarshaler turns the COM object's
        /// enumerator into a .NET IEnumerator. The new keyword hides IEnumerable's method so that
        /// these marks apply.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// New takes a name, a type and units, all as BSTRs, while Add below takes only a name;
        /// both return the Attribute.
        /// </summary>
        [DispId(4)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Attribute New([In][MarshalAs(UnmanagedType.BStr)]string Name, [In][MarshalAs(UnmanagedType.BStr)]string Type, [In][MarshalAs(UnmanagedType.BStr)]string Units);
        [DispId(5)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Attribute Add([In][MarshalAs(UnmanagedType.BStr)]string Name);
    }
}
