/*
 * Wraps the tool's collection of a cost object's activities, as CostObject.Activities hands it
 * out. Callers either walk every activity with foreach or ask for one by its Id or by its Name.
 * Both lookups send the key as a BSTR and get back an Activity interface pointer.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("D9F168DA-4C63-4D11-BCAE-721CABDC4EA7")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface Activities : IEnumerable
    {
        /// <summary>
        /// Works like Attributes.GetEnumerator, but the items are Activity objects and still need a
        /// cast from object.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// The key is the string that Activity.Id returns, not the display name that ItemByName
        /// takes.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Activity ItemById([In][MarshalAs(UnmanagedType.BStr)]string Id);
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Activity ItemByName([In][MarshalAs(UnmanagedType.BStr)]string Name);
    }
}
