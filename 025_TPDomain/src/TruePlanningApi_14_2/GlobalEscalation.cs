/*
 * Declares a COM-imported interface for a global escalation object held by the server, exposing
 * only its name. Its members have no managed body and are forwarded to the COM object, so the GUID
 * and DispIds must match the type library. The shown sources of instances are
 * IApplication.GlobalEscalations and its ItemByName, and IApplication.NewProject accepts one as an
 * optional argument.
 */
namespace TruePlanningApi_14_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// GlobalEscalation interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("CD88153F-597C-45F0-9258-ED15A9629598")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface GlobalEscalation
    {

        /// <summary>
        /// The name crosses as a BSTR in both directions, and a failing HRESULT from the server
        /// surfaces as an exception.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        string Name {
            // The name is read and written through the same DispId 2 as the setter below.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
            // Assigning the name calls into the server's object and does not change a managed
            // copy.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
    }
}
