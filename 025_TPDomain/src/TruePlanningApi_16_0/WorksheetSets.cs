/*
 * Declares the COM collection of worksheet sets. Callers can enumerate it, find a set by name, or
 * create a new set.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("6DE4F7D3-FFC1-47F5-960D-D1FBB0BD6620")]
    [DefaultMember("Item")]
    [TypeLibType(((short)4160))]
    public interface WorksheetSets : IEnumerable {
        
        /// <summary>
        /// DispId -4 marks the COM enumerator. The custom marshaler adapts the server's
        /// IEnumVARIANT so foreach works.
        /// </summary>
        [DispId(-4)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler" +
            ", CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11" +
            "d50a3a")]
        new IEnumerator GetEnumerator();
        
        /// <summary>
        /// Looks a worksheet set up by its name, sent as a BSTR.
        /// </summary>
        [DispId(3)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetSet ItemByName([In()] [MarshalAs(UnmanagedType.BStr)] string Name);
        
        /// <summary>
        /// Creates a worksheet set on the server and returns it. All three parameters are marked
        /// optional, so C# callers may leave any of them out. Name is marshaled as a VARIANT, while
        /// Country and Escalation are passed as COM interface pointers.
        /// </summary>
        [DispId(5)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetSet New([In()] [Optional()] [MarshalAs(UnmanagedType.Struct)] object Name, [In()] [Optional()] [MarshalAs(UnmanagedType.Interface)] Country Country, [In()] [Optional()] [MarshalAs(UnmanagedType.Interface)] Escalation Escalation);
    }
}
