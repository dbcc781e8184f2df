/*
 * Declares the managed view of an external COM object model so C# code can read and change cost
 * objects, their activities, attributes, definitions and calculators. Each interface is a
 * ComImport declaration with no managed logic: the runtime forwards every member call to the
 * underlying COM object and marshals arguments and results as the attributes specify. Navigation
 * runs from a CostObject to its Definition, Activities, Attributes and the child objects it
 * creates with New, from an Activity to its ActivityDefinition and Resources, and from a
 * Calculator to its CalculatorInputs. Collection interfaces expose the COM enumerator as an
 * IEnumerator so foreach works, and some add lookups by id, name or index.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics.CodeAnalysis;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    

    /// <summary>
    /// Values cross COM as plain integers, so each number must equal the one the tool uses: an
    /// ActivityType of 2 reads as Production, and a number with no member here still arrives as an
    /// unnamed ActivityTypeEnum value instead of failing.
    /// </summary>
    public enum ActivityTypeEnum
    {
        Development = 0,
        OperationAndSupport = 1,
        Production = 2,
    }

    /// <summary>
    /// With ComImport and the runtime treats this interface as the same type as any
    /// other interface carrying this GUID, so the GUID must match the tool's interface exactly. The
    /// same holds for every interface below. Members are called through slots in declaration order,
    /// so reordering, inserting or removing members shifts later calls onto different slots.
    /// </summary>
    [Guid("25123A3C-C25D-4B3F-AC35-EAD10F7BACB1")]
    [ComImportAttribute()]
    public interface Attribute
    {
        /// <summary>
        /// BStr makes the marshaler copy the COM string result into a managed string; with no
        /// InterfaceType attribute the interface is dual, so DispIds matter to late-bound IDispatch
        /// callers, while calls made through this interface go by slot.
        /// </summary>
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
    }

    [Guid("060E4F4F-42F8-465D-9966-130EA239A15E")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface Attributes : IEnumerable
    {
        /// <summary>
        /// DispId -4 is the standard new-enumerator id; the custom marshaler wraps the returned
        /// IEnumVARIANT in a managed IEnumerator, so foreach over Attributes walks the COM
        /// collection. The new modifier hides IEnumerable.GetEnumerator so this COM-backed member
        /// is the one bound.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// Name, Type and Units each go across as a BSTR, and the created Attribute comes back as
        /// an interface pointer wrapped for managed use.
        /// </summary>
        [DispId(4)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Attribute New([In][MarshalAs(UnmanagedType.BStr)]string Name, [In][MarshalAs(UnmanagedType.BStr)]string Type, [In][MarshalAs(UnmanagedType.BStr)]string Units);
        /// <summary>
        /// Unlike New, this takes only a name.
        /// </summary>
        [DispId(5)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Attribute Add([In][MarshalAs(UnmanagedType.BStr)]string Name);
    }

    [Guid("E1ED4FDB-2CAE-49BD-AD17-6ED00B6398D0")]
    [ComImportAttribute()]
    public interface Calculator
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
        [DispId(10)]
        CalculatorInputs CalculatorInputs { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(10)] get; }
        /// <summary>
        /// Neither method returns a value, so a failure reported by the tool surfaces as a
        /// COMException built from the failing HRESULT rather than through a result.
        /// </summary>
        [DispId(18)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Calculate();
        [DispId(19)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void MapOutputs();
    }

    [Guid("91DD2E9B-B582-487B-AEF9-DD9F25D603BE")]
    [ComImportAttribute()]
    public interface CalculatorDefinition
    {
        [DispId(1)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
        [DispId(3)]
        CalculatorInputDefinitions CalculatorInputDefinitions { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; }
        /// <summary>
        /// Exposed as int rather than bool, so no boolean conversion is applied and callers see the
        /// raw number.
        /// </summary>
        [DispId(7)]
        int IsHtml { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(7)] get; }
    }

    [Guid("4C993154-B1E9-4496-B6CD-60FF11CBCB36")]
    [ComImportAttribute()]
    public interface CalculatorDefinitions : IEnumerable
    {
        [DispId(1)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
        /// <summary>
        /// DispId 0 is the default-member id, so late-bound callers reach this indexer as the
        /// collection's default item; the index goes across as a plain int.
        /// </summary>
        [DispId(0)]
        CalculatorDefinition this[[In]int Index] { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(0)] get; }
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
    }

    [Guid("6D852A5F-6C9B-41E9-B0CE-4120A70F133F")]
    [ComImportAttribute()]
    public interface CalculatorInput
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
        /// <summary>
        /// Struct marshals the value as a VARIANT in both directions, its type chosen from the
        /// managed value: setting 5 sends a 4-byte integer variant, while setting 5.0 sends a
        /// double variant.
        /// </summary>
        [DispId(7)]
        dynamic Value { [return: MarshalAs(UnmanagedType.Struct)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(7)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(7)][param: MarshalAs(UnmanagedType.Struct)][param: In] set; }
    }

    [Guid("3757E49B-94BF-44B3-B93E-B7B8FDD74951")]
    [ComImportAttribute()]
    public interface CalculatorInputDefinition
    {
        [DispId(1)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
    }

    [Guid("29C40ACC-09DA-453B-B19D-8C265A53A6E3")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface CalculatorInputDefinitions : IEnumerable
    {
        /// <summary>
        /// Same enumerator bridge as Attributes, letting foreach walk the input definitions.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
    }

    [Guid("56A19CD3-CDD4-438A-8A76-064711207A51")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface CalculatorInputs : IEnumerable
    {
        /// <summary>
        /// Same enumerator bridge, letting foreach walk the calculator's live inputs.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
    }

    [Guid("6209E8E3-3845-40CA-900E-3DE4A66103F3")]
    [ComImportAttribute()]
    public interface Connections : IEnumerable
    {
        [DispId(-531)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(-531)] get; }

        /// <summary>
        /// Without MarshalAs, name still marshals as a BSTR, the default for strings on COM
        /// interface methods, and the result as an interface pointer.
        /// </summary>
        Connection ItemByName(string name);

        /// <summary>
        /// The indexer is called through its get accessor's slot, placed after ItemByName in
        /// declaration order.
        /// </summary>
        Connection this[int index] { get; }
    }

    [Guid("77C64DF0-7D11-48B8-B862-06064FAA06C9")]
    [ComImportAttribute()]
    public interface CostObject
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)][param: MarshalAs(UnmanagedType.BStr)][param: In] set; }
        [DispId(3)]
        string Note { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)][param: MarshalAs(UnmanagedType.BStr)][param: In] set; }
        /// <summary>
        /// The setter passes an interface pointer, so the assigned WorksheetSet must itself be a
        /// COM object.
        /// </summary>
        [DispId(4)]
        WorksheetSet WorksheetSet { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(4)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(4)][param: MarshalAs(UnmanagedType.Interface)][param: In] set; }
        /// <summary>
        /// COM CURRENCY holds an integer count of ten-thousandths, so a raw 123456 arrives as
        /// 12.3456m and no value carries more than four decimal places; Activity.EstimatedCost is a
        /// double instead.
        /// </summary>
        [DispId(5)]
        decimal EstimatedCost { [return: MarshalAs(UnmanagedType.Currency)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(5)] get; }
        [DispId(7)]
        int Level { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(7)] get; }
        [DispId(10)]
        Inputs Inputs { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(10)] get; }
        [DispId(11)]
        Metrics Metrics { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(11)] get; }
        /// <summary>
        /// Returns the activities collection owned by this cost object, which supports lookup by id
        /// or name.
        /// </summary>
        [DispId(12)]
        Activities Activities { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(12)] get; }
        [DispId(13)]
        string Id { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(13)] get; }
        /// <summary>
        /// Name is an optional VARIANT: when a C# caller omits it, a missing-argument value is
        /// passed and the tool picks the behaviour; Definition decides what kind of object is
        /// created.
        /// </summary>
        [DispId(16)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        CostObject New([In][MarshalAs(UnmanagedType.Interface)] CostObjectDefinition Definition, [In, Optional][MarshalAs(UnmanagedType.Struct)] object Name, [In, Optional] InsertAs InsertAs);
        [DispId(18)]
        CostObjectDefinition Definition { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(18)] get; }
        [DispId(20)]
        Attributes Attributes { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(20)] get; }

        /// <summary>
        /// With no DispId or MarshalAs, the double crosses as an 8-byte float and the call goes
        /// purely by slot.
        /// </summary>
        double LaborRequirement { get; }

        /// <summary>
        /// Default bool marshaling on COM interfaces uses VARIANT_BOOL, where true is -1 and false
        /// is 0; the setter sends -1 for true.
        /// </summary>
        bool IsWorksheetSetInherited { get; set; }
    }

    [Guid("A3F9BDC1-6DE1-4A72-8756-C669E281E0B8")]
    [ComImportAttribute()]
    public interface CostObjectDefinition
    {
        [DispId(1)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
        [DispId(2)]
        string InternalName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
        [DispId(3)]
        InputDefinitions InputDefinitions { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; }
        [DispId(8)]
        ActivityDefinitions ActivityDefinitions { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(8)] get; }

        /// <summary>
        /// Declared dynamic with no MarshalAs, the value arrives as a VARIANT, so its runtime type
        /// depends on what the tool returns.
        /// </summary>
        dynamic SmallIcon { get; }
    }

    [Guid("D08F7C52-2A89-485C-AAA4-BD35FD5ABBC0")]
    [ComImportAttribute()]
    public interface Activity
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)][param: MarshalAs(UnmanagedType.BStr)][param: In] set; }
        [DispId(3)]
        string Id { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; }
        /// <summary>
        /// DateTime crosses COM as an OLE Automation DATE, a double counting days whose fractional
        /// part is the time of day, so 0.5 into a day is 12:00.
        /// </summary>
        [DispId(9)]
        DateTime StartDate { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(9)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(9)][param: In] set; }
        [DispId(10)]
        DateTime EndDate { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(10)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(10)][param: In] set; }
        /// <summary>
        /// The calculated dates have no setter; only StartDate and EndDate can be written.
        /// </summary>
        [DispId(11)]
        DateTime CalculatedStartDate { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(11)] get; }
        [DispId(12)]
        DateTime CalculatedEndDate { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(12)] get; }
        [DispId(14)]
        double EstimatedCost { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(14)] get; }
        [DispId(16)]
        Resources Resources { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(16)] get; }
        /// <summary>
        /// Links the activity back to its definition, whose ActivityType tells which of the three
        /// ActivityTypeEnum kinds it belongs to.
        /// </summary>
        [DispId(17)]
        ActivityDefinition Definition { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(17)] get; }

        double LaborRequirement { get; }
    }

    [Guid("6A516587-9844-472A-A84E-54B1E35D58DF")]
    [ComImportAttribute()]
    public interface ActivityDefinition
    {
        [DispId(1)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
        [DispId(2)]
        string InternalName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
        [DispId(3)]
        string Description { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; }
        /// <summary>
        /// The enum is marshaled as its underlying 4-byte integer, so the tool's number maps
        /// straight onto ActivityTypeEnum.
        /// </summary>
        [DispId(5)]
        ActivityTypeEnum ActivityType { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(5)] get; }
    }

    [Guid("D9F168DA-4C63-4D11-BCAE-721CABDC4EA7")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface Activities : IEnumerable
    {
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// The id goes across as a BSTR and the match is returned as an interface pointer.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Activity ItemById([In][MarshalAs(UnmanagedType.BStr)]string Id);
        /// <summary>
        /// Same as ItemById, but matched on the activity name.
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Activity ItemByName([In][MarshalAs(UnmanagedType.BStr)]string Name);
    }

    [Guid("EE9ABCBF-7520-4D81-B518-6BB78A6199D3")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface ActivityDefinitions : IEnumerable
    {
        /// <summary>
        /// Same enumerator bridge, letting foreach walk the activity definitions a
        /// CostObjectDefinition allows.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
    }
    
}
