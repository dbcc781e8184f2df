/*
 * Declares the COM collection of WorksheetActivity objects that a WorksheetCostObject returns,
 * which callers can walk with foreach or search by name.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("B5B5C702-AB64-47B9-BBF2-C334D4F776B6")]
    [DefaultMember("Item")]
    [TypeLibType(((short)4160))]
    public interface WorksheetActivities : IEnumerable {
        
        /// <summary>
        /// DispId -4 marks the COM enumerator. The custom marshaler turns the server's IEnumVARIANT
        /// into an IEnumerator, and the flags hide the member from browsers.
        /// </summary>
        [DispId(-4)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler" +
            ", CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11" +
            "d50a3a")]
        new IEnumerator GetEnumerator();
        
        /// <summary>
        /// Looks an activity up by its name, sent as a BSTR, and returns it as an interface
        /// pointer.
        /// </summary>
        [DispId(3)]
        [TypeLibFunc(((short)65))]
        [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetActivity ItemByName([In()] [MarshalAs(UnmanagedType.BStr)] string Name);
    }
}
