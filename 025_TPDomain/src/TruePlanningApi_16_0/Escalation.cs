/*
 * Describes one escalation as a COM-imported interface: naming and country data, two year settings
 * and a table of double values indexed by int. Every accessor is marked InternalCall and has no
 * managed body, so each read and write goes through the COM runtime to the object that implements
 * the interface with this Guid. The getter and setter of each property share one DispId, so
 * late-bound callers see a single property per name.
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
    /// Escalation interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("6696D1BF-0AA4-4C89-B20B-44F22ED340A6")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Escalation
    {
        /// <summary>
        /// Gets or sets the name of the escalation
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        string Name {
            // Strings cross as BSTR in both directions. The return attribute here and the param
            // attribute on the setter must stay paired, or reads and writes would marshal
            // differently.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Gets or sets the country relating to the escalation. 
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        Country Country {
            // The country is passed and returned as a COM interface pointer rather than as data.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(3)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(3)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }

        /// <summary>
        /// Gets or sets the start of the fiscal year for the escalation
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        int StartOfFiscalYear {
            // A plain int needs no marshalling attribute. It crosses as a 32-bit integer, and no
            // range check is made on the managed side.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(4)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(4)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }

        /// <summary>
        /// Gets or sets the value of the escalation
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        [System.Runtime.CompilerServices.IndexerName("Value")]
        double this[[System.Runtime.InteropServices.In()] int Value] {
            // IndexerName gives the indexer the metadata name Value instead of Item. escalation[i]
            // in C# and a late-bound call on DispId 5 with one int reach the same member, which
            // returns the double for that index.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(5)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(5)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }

        /// <summary>
        /// Gets or sets the year of economics of the escalation
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        int YearOfEconomics {
            // This property takes and returns a plain int, unlike the yearEconomics argument of
            // Escalations.New, which is a VARIANT.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(6)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(6)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
    }
}
