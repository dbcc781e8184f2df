/*
 * COM collection of WorksheetActivity items, which foreach can walk because the custom marshaler
 * converts its dispatch ID -4 enumerator.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    
    [ComImport, DefaultMember("Item"), Guid("CD3F3581-541A-49E7-8E2B-D496B90B406F")]
    public interface WorksheetActivities : IEnumerable
    {
        // Methods
        [DispId(-4)] [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();

        /// <summary>
        /// Looks up one activity by its name, which is passed to the COM object as a BSTR.
        /// </summary>
        [DispId(3)] [return: MarshalAs(UnmanagedType.Interface)]
        WorksheetActivity ItemByName([MarshalAs(UnmanagedType.BStr), In] string Name);
    }
}
