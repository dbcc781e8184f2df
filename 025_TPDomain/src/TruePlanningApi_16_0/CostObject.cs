/*
 * A cost object of the tool. It has a name, a note and a worksheet set that can be changed, and
 * read-only figures: estimated cost, level, id and labor requirement. It also links to its inputs,
 * metrics, activities and attributes, and to the CostObjectDefinition describing its kind. New
 * creates a further cost object from a definition, with an optional name and an InsertAs
 * placement.
 */
namespace TruePlanningApi_16_0
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("77C64DF0-7D11-48B8-B862-06064FAA06C9")]
    [ComImportAttribute()]
    public interface CostObject
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)][param: MarshalAs(UnmanagedType.BStr)][param: In] set; }
        [DispId(3)]
        string Note { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)][param: MarshalAs(UnmanagedType.BStr)][param: In] set; }
        /// <summary>
        /// WorksheetSet passes an interface pointer both ways, so the setter must be given a
        /// WorksheetSet object from the tool itself, not one built in managed code.
        /// </summary>
        [DispId(4)]
        WorksheetSet WorksheetSet { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(4)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(4)][param: MarshalAs(UnmanagedType.Interface)][param: In] set; }
        /// <summary>
        /// Currency is an 8-byte integer scaled by 10,000, so values carry at most four decimal
        /// places. For example, a raw 12345678 reads as 1234.5678m.
        /// </summary>
        [DispId(5)]
        decimal EstimatedCost { [return: MarshalAs(UnmanagedType.Currency)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(5)] get; }
        /// <summary>
        /// Level is read-only here; the tool sets it and nothing in this interface changes it.
        /// </summary>
        [DispId(7)]
        int Level { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(7)] get; }
        [DispId(10)]
        Inputs Inputs { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(10)] get; }
        [DispId(11)]
        Metrics Metrics { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(11)] get; }
        [DispId(12)]
        Activities Activities { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(12)] get; }
        /// <summary>
        /// Id is a string, the same type CostObjects.ItemById takes, unlike the int position that
        /// the collection's indexer uses.
        /// </summary>
        [DispId(13)]
        string Id { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(13)] get; }
        /// <summary>
        /// Name is a VARIANT so that it can be left out. Omitting it sends a missing-argument
        /// marker rather than null, and an omitted InsertAs is passed as its zero value.
        /// </summary>
        [DispId(16)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        CostObject New([In][MarshalAs(UnmanagedType.Interface)] CostObjectDefinition Definition, [In, Optional][MarshalAs(UnmanagedType.Struct)] object Name, [In, Optional] InsertAs InsertAs);
        /// <summary>
        /// Definition returns a CostObjectDefinition, the same type that New takes as its first
        /// argument.
        /// </summary>
        [DispId(18)]
        CostObjectDefinition Definition { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(18)] get; }
        [DispId(20)]
        Attributes Attributes { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(20)] get; }
        /// <summary>
        /// Members of an imported COM interface bind to the tool's vtable slots in declaration
        /// order, so LaborRequirement must stay last and no member may be inserted above it or
        /// reordered.
        /// </summary>
        double LaborRequirement { get; }
    }
}
