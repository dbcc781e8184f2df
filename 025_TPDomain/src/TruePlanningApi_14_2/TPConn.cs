/*
 * Declares managed views of a COM automation server's objects so .NET code can call them directly:
 * activities and their definitions, calculators and their inputs, connections and cost objects.
 * Each interface is marked as imported and carries a GUID, which the runtime uses when it asks a
 * COM object for that interface, so casting a returned object to one of these types succeeds only
 * when the GUID matches the server's. Callers reach objects by navigating from one to the next: a
 * CostObject yields its Activities, and an Activity yields its Resources and Definition.
 * Collections are walked with foreach through a marshaled COM enumerator.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
 
namespace TruePlanningApi_14_2
{
    #pragma warning disable 1591

    /// <summary>
    /// Collection of the activities of a cost object, reachable by enumeration or by lookup on an
    /// id or a name.
    /// </summary>
    [ComImport()]
    [DefaultMember("Item")]
    [Guid("8B93DBFD-DB24-4EF4-85F9-0EC5662597B3")]
    public interface Activities : IEnumerable
    {
        /// <summary>
        /// DispId -4 is the standard COM dispatch id for a new enumerator. The custom marshaler
        /// wraps the returned IEnumVARIANT as an IEnumerator so foreach works, and new hides the
        /// inherited IEnumerable member so that this COM-backed one is the one called.
        /// </summary>
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(-4)]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// The key crosses as a BSTR, and the server decides what comes back when no activity has
        /// that id.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(2)]
        Activity ItemById([In, MarshalAs(UnmanagedType.BStr)] string Id);
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(3)]
        Activity ItemByName([In, MarshalAs(UnmanagedType.BStr)] string Name);
    }

    /// <summary>
    /// An activity's StartDate and EndDate have setters, but CalculatedStartDate and
    /// CalculatedEndDate have only getters, so this view can read the calculated dates but never
    /// write them.
    /// </summary>
    [Guid("9F4E4349-5FE0-43AA-B6B4-98FCA9AB3A3D")]
    [ComImport()]
    public interface Activity
    {
        [DispId(2)]
        string Name
        {
                // InternalCall with the Runtime code type leaves the body empty, and the runtime
                // forwards each call to the COM object. The BStr markers convert .NET strings to
                // and from COM BSTRs in both directions.
                [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(2)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
                [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(2)] [param: In][param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(3)]
        string Id
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(3)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        [DispId(9)]
        DateTime StartDate
        {
            // DateTime values cross as COM DATE values through the default marshaler, with no
            // attribute needed.
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(9)]
            get;
            [param: In]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(9)]
            set;
        }
        [DispId(10)]
        DateTime EndDate
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(10)]
            get;
            [param: In]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(10)]
            set;
        }
        [DispId(11)]
        DateTime CalculatedStartDate
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(11)]
            get;
        }
        [DispId(12)]
        DateTime CalculatedEndDate
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(12)]
            get;
        }
        [DispId(16)]
        Resources Resources
        {
                // Every read of this property is a call into the server, which hands back the
                // resource collection as an interface pointer.
                [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(16)][return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(17)]
        ActivityDefinition Definition
        {
                [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(17)][return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// This property carries no DispId. Calls through an imported interface still go by its
        /// position in declaration order, so the members of each interface here must stay in the
        /// order the server expects.
        /// </summary>
        double LaborRequirement { get; }
        /// <summary>
        /// Here the cost is a double, while CostObject exposes its own EstimatedCost as a
        /// Currency-marshaled decimal.
        /// </summary>
        [DispId(14)]
        double EstimatedCost { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(14)] get; }
    }

    /// <summary>
    /// Describes the kind of an activity: a display name, an internal name and the lifecycle phase
    /// in ActivityType.
    /// </summary>
    [ComImport()]
    [Guid("8A55C425-7620-48D0-9EAF-6FC1AD374868")]
    public interface ActivityDefinition
    {
        [DispId(1)]
        string Name
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(1)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        [DispId(2)]
        string InternalName
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        [DispId(5)]
        ActivityTypes ActivityType
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(5)]
            get;
        }
    }

    [Guid("9432BA60-0793-4275-BB41-16B33573B929")]
    [ComImport()]
    [DefaultMember("Item")]
    public interface ActivityDefinitions : IEnumerable
    {
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(-4)]
        new IEnumerator GetEnumerator();
    }

    /// <summary>
    /// The members cross the COM boundary as plain integers, so each value must equal the server's
    /// code for that phase. For example, a returned 1 reads as Production and a returned 2 reads as
    /// OperationAndSupport.
    /// </summary>
    public enum ActivityTypes
    {
        Development = 0,
        Production = 1,
        OperationAndSupport = 2
    }

    /// <summary>
    /// A calculator instance exposes its inputs as a collection and offers two parameterless
    /// actions, Calculate and MapOutputs, each a separate round trip to the server.
    /// </summary>
    [Guid("44E5199B-E6E5-4211-9D5E-22793DDC4B60")]
    [ComImport()]
    public interface Calculator
    {
        [DispId(2)]
        string Name
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(2)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        [DispId(10)]
        CalculatorInputs CalculatorInputs
        {
                [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(10)]
            get;
        }
        /// <summary>
        /// Dispatch ids in this interface are written in hex: 0x12 is 18 and 0x13 is 19.
        /// </summary>
        [DispId(0x12)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Calculate();
        [DispId(0x13)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void MapOutputs();
    }

    /// <summary>
    /// The template of a calculator, listing the definitions of its inputs by name.
    /// </summary>
    [ComImport()]
    [Guid("F92DAC74-8385-4C2C-A4C2-083290E7788D")]
    public interface CalculatorDefinition
    {
        [DispId(1)]
        string Name
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        [DispId(3)]
        CalculatorInputDefinitions CalculatorInputDefinitions
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
        get;
        }
        /// <summary>
        /// IsHtml comes back as an int rather than a bool, so callers must compare it against a
        /// number themselves.
        /// </summary>
        [DispId(7)]
        int IsHtml
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(7)]
            get;
        }
    }

    [Guid("7894207E-6E3F-4620-B16D-C9156E540592")]
    [ComImport()]
    public interface CalculatorDefinitions : IEnumerable
    {
        [DispId(1)]
        int Count
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(1)]
            get;
        }
        /// <summary>
        /// DispId 0 is the COM default-value member, so this indexer maps to the collection's
        /// default item. The int index is passed straight to the server, and nothing here fixes
        /// whether counting starts at zero or one.
        /// </summary>
        [DispId(0)]
        CalculatorDefinition this[[In] int Index]
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(0)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(-4)]
        new IEnumerator GetEnumerator();
    }

    [Guid("DF18E218-FB0F-49CE-9EE3-44E5C790C211")]
    [ComImport()]
    public interface CalculatorInput
    {
        [DispId(2)]
        string Name
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        /// <summary>
        /// Value is declared dynamic and marshaled as a VARIANT, so numbers, strings or dates can
        /// be read or written through it. Type checks on the value happen only at run time, when
        /// the server accepts or rejects it.
        /// </summary>
        [DispId(7)]
        dynamic Value
        {
            [DispId(7)]
            [return: MarshalAs(UnmanagedType.Struct)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
            [param: In]
            [param: MarshalAs(UnmanagedType.Struct)]
            [DispId(7)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            set;
        }
    }

    [ComImport()]
    [Guid("29C66E1C-23E5-435E-A2BF-4105F0BF1BFE")]
    public interface CalculatorInputDefinition
    {
        [DispId(1)]
        string Name
        {
                [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(1)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
    }

    [Guid("1FDA10DA-339E-40FA-A174-5CECC8821EC6")]
    [ComImport()]
    [DefaultMember("Item")]
    public interface CalculatorInputDefinitions : IEnumerable
    {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }

    [Guid("70C54DC6-FE1D-47E5-A038-A1BADD5394BF")]
    [ComImport()]
    [DefaultMember("Item")]
    public interface CalculatorInputs : IEnumerable
    {
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [DispId(-4)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new IEnumerator GetEnumerator();
    }

    /// <summary>
    /// Lists the server's connections, with a count, a default entry, positional access and lookup
    /// by name.
    /// </summary>
    [Guid("ECE1C52E-BAA2-42A7-B1AF-E83AD2AC1EDC")]
    [ComImport()]
    public interface Connections : IEnumerable
    {
        [DispId(-531)]
        int Count
        {
        [DispId(-531), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        [DispId(3)]
        Connection Default
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// The indexer and ItemByName carry no interop attributes, so their arguments and results
        /// use default marshaling. Their place in the declaration order decides which server slot
        /// each one calls.
        /// </summary>
        Connection this[int index] { get; }

        Connection ItemByName(string name);
    }

    /// <summary>
    /// A node in the project's cost object tree. It holds a name, a note, a worksheet set, inputs,
    /// metrics and activities, reports its Level, and New creates another node from a definition.
    /// </summary>
    [Guid("47E93669-4CB3-4CA4-AC2F-70F59E87BC2D")]
    [ComImport()]
    public interface CostObject
    {
        [DispId(2)]
        string Name
        {
        [DispId(2)][return: MarshalAs(UnmanagedType.BStr)][MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        [param: In]
        [param: MarshalAs(UnmanagedType.BStr)]
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        set;
    }
        [DispId(3)]
        string Note
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(3)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
            [param: MarshalAs(UnmanagedType.BStr)]
            [DispId(3)]
            [param: In]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            set;
        }
        /// <summary>
        /// The worksheet set can be both read and replaced. In each direction it crosses as an
        /// interface pointer.
        /// </summary>
        [DispId(4)]
        WorksheetSet WorksheetSet
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(4)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: MarshalAs(UnmanagedType.Interface)]
            [DispId(4)]
            [param: In]
            set;
        }
        /// <summary>
        /// Level is read-only here, so a node's depth changes only through the server.
        /// </summary>
        [DispId(7)]
        int Level
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(7)]
            get;
        }
        [DispId(10)]
        Inputs Inputs
        {
            [DispId(10)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)][return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(11)]
        Metrics Metrics
        {
            [DispId(11), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)][return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(12)]
        Activities Activities
        {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(12)][return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(13)]
        string Id
        {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(13)][return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        /// <summary>
        /// Name is marshaled as a VARIANT so a missing value can be sent, and both Name and
        /// InsertAs are marked optional. A caller may therefore omit them and let the server's
        /// defaults apply. The new cost object comes back as an interface pointer.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime), DispId(16)]
        CostObject New([In, MarshalAs(UnmanagedType.Interface)] CostObjectDefinition Definition, [In, MarshalAs(UnmanagedType.Struct), Optional] object Name, [In, Optional] InsertAs InsertAs);

        [DispId(18)]
        CostObjectDefinition Definition
        {
            [DispId(18)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }

        /// <summary>
        /// Like its sibling on Activity, this property has no DispId, so it relies on its position
        /// in the declaration order.
        /// </summary>
        double LaborRequirement { get; }

        /// <summary>
        /// This flag sits next to WorksheetSet and has a plain get and set with default bool
        /// marshaling.
        /// </summary>
        bool IsWorksheetSetInherited { get; set; }
        /// <summary>
        /// Currency is COM's 64-bit fixed-point money type with four decimal places. Marshaling it
        /// as Currency yields a decimal with no floating-point rounding, so a stored 12345.6789
        /// arrives as 12345.6789m.
        /// </summary>
        [DispId(5)]
        decimal EstimatedCost { [return: MarshalAs(UnmanagedType.Currency)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(5)] get; }
    }
}
