/*
 * Declares the COM collection of escalations: it can be read by position, enumerated with foreach,
 * searched by name, and grown with New. Each attributed member is an InternalCall that the runtime
 * forwards to the COM object by its dispatch id.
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
    /// Escalations interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("C1C4F138-A9BA-4139-995E-10C2F89F64C3")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Escalations : System.Collections.IEnumerable  
    {

        /// <summary>
        /// Dispatch id 0 makes this positional indexer the collection's default value member.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(0)]
        Escalation this[[System.Runtime.InteropServices.In()] int Index] {
            // The escalation comes back as a COM interface pointer.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(0)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// Dispatch id -4 and the enumerator marshaler expose the COM enumerator as an IEnumerator
        /// for foreach.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// Only the name is required; the three optional arguments may be omitted, and the two year
        /// arguments travel as VARIANTs (object marshaled as Struct), so a caller may pass an int
        /// or leave them out.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        Escalation New([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] Country Country, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object yearEconomics, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object startFiscalYear);

        /// <summary>
        /// Unlike the other members this lookup carries no dispatch id or marshaling attribute, so
        /// the runtime's default interface marshaling applies to the name and the result.
        /// </summary>
        Escalation ItemByName(string name);
    }
}
