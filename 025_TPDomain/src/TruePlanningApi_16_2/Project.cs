/*
 * Declares the managed view of a COM project object, in which each member is tied to a dispatch ID
 * and a marshaling rule, so calls from .NET cross into the COM server. Strings travel as BSTRs,
 * child objects as interface pointers, and decimal values as COM currency. Cost objects, worksheet
 * sets and escalations are reached through read-only properties, while Open, Calculate, Save and
 * Close act on the whole project.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    /// <summary>
    /// The GUID is the COM interface ID. With this type is treated as the same type
    /// as any other declaration with this GUID, so the GUID must not change.
    /// </summary>
    [ComImport, Guid("C3C4C9C7-3A4A-4B3D-8328-CB7F44800FDA")]
    public interface Project
    {
        // Properties
        [DispId(2)]
        string Name
        {
            [DispId(2)] [return: MarshalAs(UnmanagedType.BStr)] get;
            [DispId(2)] [param: In, MarshalAs(UnmanagedType.BStr)] set;
        }

        /// <summary>
        /// Country crosses as a COM interface pointer in both directions, so the setter takes a
        /// Country object rather than a code or a name.
        /// </summary>
        [DispId(3)]
        Country Country
        {
            [DispId(3)] [return: MarshalAs(UnmanagedType.Interface)] get;
            [DispId(3)] [param: In, MarshalAs(UnmanagedType.Interface)] set;
        }
        
        [DispId(6)]
        DateTime StartDate { [DispId(6)] get; [DispId(6)] [param: In] set; }
        
        [DispId(7)]
        DateTime EndDate { [DispId(7)] get; [DispId(7)] [param: In] set; }
        
        [DispId(8)]
        int FiscalYear { [DispId(8)] get; [DispId(8)] [param: In] set; }
        
        [DispId(9)]
        bool IsApplyEscalation { [DispId(9)] get; [DispId(9)] [param: In] set; }
        
        [DispId(10)]
        DateTime OutputYear { [DispId(10)] get; [DispId(10)] [param: In] set; }

        /// <summary>
        /// Read-only, as are WorksheetSets and Escalations; each returns an interface pointer to a
        /// collection that the COM object holds.
        /// </summary>
        [DispId(13)]
        CostObjects CostObjects { [DispId(13)] [return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(14)]
        WorksheetSets WorksheetSets { [DispId(14)] [return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(15)]
        Escalations Escalations { [DispId(15)] [return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(16)]
        string Id { [DispId(16)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        
        [DispId(36)]
        DateTime ExchangeRateYear { [DispId(36)] get; [DispId(36)] [param: In] set; }

        /// <summary>The BOE configuration saved with the project (JSON text).</summary>
        string BOEConfiguration { get; set; }

        // Methods
        [DispId(17)]
        void Save();
        [DispId(18)]
        void Calculate();
        [DispId(19)]
        void Open();
        [DispId(20)]
        void Close();
        /// <summary>
        /// fileName and filePath are passed as two separate BSTR arguments.
        /// </summary>
        [DispId(34)]
        void Export([MarshalAs(UnmanagedType.BStr), In] string fileName, [MarshalAs(UnmanagedType.BStr), In] string filePath);
        [DispId(40)]
        void SaveAs([MarshalAs(UnmanagedType.BStr), In] string newName);
        /// <summary>
        /// Member order sets the vtable slots of this interface, which is dual by default, so these
        /// members stay after SaveAs even though their dispatch IDs are lower.
        /// </summary>
        [DispId(12)]
        decimal EstimatedCost
        {
            // Currency marshaling maps a COM CURRENCY value, a 64-bit integer scaled by 10,000, to
            // decimal, so a stored 12345000 arrives as 1234.5.
            [DispId(12)]
            [return: MarshalAs(UnmanagedType.Currency)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }
        [DispId(27)]
        bool LockState
        {
            [DispId(27)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }
        [DispId(11)]
        string OwnerName
        {
            [DispId(11)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        DateTime LastModified { get; }
    }
}
