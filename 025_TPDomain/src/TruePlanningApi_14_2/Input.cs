/*
 * Declares the COM interface for a single input. Text properties cross as BSTRs, collections and
 * the definition cross as interface pointers, and Value and DefaultValue cross as VARIANTs that
 * surface as dynamic, so their runtime type is whatever the COM object returns. Only Note, Value,
 * Unit, IsInherited and EconomicBaseYear can be written; every other property has a getter alone.
 * Declaration order, not DispId, fixes the slot each accessor is called through, so members keep
 * their place even where DispIds run out of sequence.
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
    /// Input interface for TruePlanning API 016.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("8F5C752D-ABA2-4594-A8A8-062AE2F3F90F")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Input
    {
        /// <summary>
        /// Gets the name of the input
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        string Name {
            // Read-only: no setter is declared, so an input cannot be renamed through this
            // interface.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
        }

        /// <summary>
        /// Gets and sets the note for the input
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        string Note {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(3)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
            // The new note is passed In as a BSTR, and the setter gives nothing back.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(3)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Gets and sets the value for the input.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        dynamic Value {
            // Marshaled as a VARIANT, so reading yields whatever type the COM object puts in it,
            // and member access on the result binds at run time.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(7)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
            get;
            // Any value that converts to a VARIANT can be assigned. Whether it is accepted is up
            // to the COM object, and a failing call reaches the caller as an exception.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(7)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
            set;
        }

        /// <summary>
        /// Gets and sets the unit for the input.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        string Unit {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(8)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
            // Written In as a BSTR like Note; the setter returns nothing to show whether the unit
            // was taken.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(8)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Gets and sets wether the input is inherited 
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        bool IsInherited {
            // In a COM interface a bool marshals by default as VARIANT_BOOL, so no MarshalAs is
            // needed here.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(9)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(9)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }

        /// <summary>
        /// Gets the spread distribution for the input.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        string SpreadDistribution {
            // Read-only and returned as plain text rather than an enum, so callers compare
            // strings.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(13)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
        }

        /// <summary>
        /// Gets wether the input is inheritanced available.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(15)]
        bool IsInheritanceAvailable {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(15)]
            get;
        }

        /// <summary>
        /// Gets the list of units available for the input.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(16)]
        Words UnitList {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(16)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// Gets and sets the economics year.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(18)]
        System.DateTime EconomicBaseYear {
            // A full DateTime, though named for a year. It marshals as an OLE DATE, so a caller
            // who means a single year still passes a whole date.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(18)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(18)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }

        /// <summary>
        /// Gets the input definition
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(21)]
        InputDefinition Definition {
            // Returns the InputDefinition as an interface pointer. There is no setter, so the
            // definition cannot be swapped through this interface.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(21)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// Gets the calculators for the input
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(29)]
        calculators calculators {
            // Declared before DefaultValue even though its DispId of 29 is higher than 26.
            // Early-bound calls follow declaration order, so moving either property would shift
            // the slots that come after it.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(29)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// Gets the input's default value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(26)]
        dynamic DefaultValue {
            // Like Value, this is a VARIANT surfaced as dynamic, but it is read-only.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(26)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
            get;
        }

        /// <summary>
        /// Selections and Id carry neither a DispId nor an InternalCall mark, yet they still take
        /// the last two slots in declaration order, after DefaultValue.
        /// </summary>
        Selections Selections { get; }

        /// <summary>
        /// Id is a string, the same type that CostObjects.ItemById in TruePlanningApi_16_0 takes as
        /// its key.
        /// </summary>
        string Id { get; }
    }
}
