/*
 * One country: its name, read through dispatch id 1, and its currency symbol. Countries.ItemByName
 * returns one, and Escalation.Country accepts one.
 */
namespace TruePlanningApi_16_0
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// Country interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("23262582-9A34-47F7-842B-C4E7E15801E4")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Country
    {

        [System.Runtime.InteropServices.DispIdAttribute(1)]
        string Name {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(1)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
        }
        /// <summary>
        /// CurrencySymbol has no MarshalAs, so its string uses the COM interop default, a BSTR; as
        /// the last member it must keep its place for the vtable order.
        /// </summary>
        string CurrencySymbol { get; }
    }
}
