/*
 * Collection of WorksheetCostObject items that .NET can enumerate, with the custom marshaler
 * converting the dispatch ID -4 enumerator from IEnumVARIANT.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    
    [ComImport, Guid("9BD70B6E-8727-45DC-BF8B-8E21786760F2")]
    [DefaultMember("Item")]
    public interface WorksheetCostObjects : IEnumerable
    {
        // Methods
        [DispId(-4)] [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();

        /// <summary>
        /// Finds one cost object by its name, which crosses as a BSTR.
        /// </summary>
        [DispId(3)] [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetCostObject ItemByName([MarshalAs(UnmanagedType.BStr), In] string Name);
    }
}
