/*
 * Reads and drives one project through COM. Its name, country, start and end dates, fiscal year,
 * escalation switch, output year and exchange-rate year can be read and written. Owner, estimated
 * cost, id, lock state, the user holding it and the last-modified time are read-only. Its cost
 * objects, worksheet sets and escalations are reached as collection interfaces. Save, Calculate,
 * Open, Close and Export act on the project in the server, and a failing HRESULT from any call is
 * raised as an exception.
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
    ///An object that represents the Project data structure. This will contain all the required information to calculate a Project.
    ///</summary>
    [CompilerGenerated()]
    [Guid("8895ca90-0cc8-466e-8fff-987e841143c3")]
    [ComImport()]
    public interface Project
    {

        /// <summary>
        /// A property's getter and setter share one dispatch ID, as COM property get and put do.
        /// The name travels as a BSTR both ways, and the setter's In attribute marks it as passed
        /// only into the server.
        /// </summary>
        [DispId(2)]
        string Name
        {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(2)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Country is passed as a COM interface pointer in both directions, so the setter needs an
        /// object that implements the Country interface.
        /// </summary>
        [DispId(3)]
        Country Country
        {
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(3)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Interface)]
            set;
        }

        /// <summary>
        /// DateTime crosses as an OLE Automation DATE: a double that counts days, with the fraction
        /// as the time of day. For example, a fraction of 0.5 is noon.
        /// </summary>
        [DispId(6)]
        System.DateTime StartDate
        {
            [DispId(6)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(6)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            set;
        }

        [DispId(7)]
        System.DateTime EndDate
        {
            [DispId(7)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(7)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            set;
        }

        [DispId(8)]
        int FiscalYear
        {
            [DispId(8)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(8)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            set;
        }

        /// <summary>
        /// On COM interfaces, bool is marshaled as a VARIANT_BOOL, where true is -1 and false is 0.
        /// </summary>
        [DispId(9)]
        bool IsApplyEscalation
        {
            [DispId(9)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(9)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            set;
        }

        [DispId(10)]
        System.DateTime OutputYear
        {
            [DispId(10)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(10)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            set;
        }

        [DispId(11)]
        string OwnerName
        {
            [DispId(11)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// Currency marshaling moves a 64-bit integer scaled by 10,000, so the cost carries at most
        /// four decimal places. For example, 1234.5678 arrives as the integer 12345678 divided by
        /// 10,000.
        /// </summary>
        [DispId(12)]
        decimal EstimatedCost
        {
            [DispId(12)]
            [return: MarshalAs(UnmanagedType.Currency)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// CostObjects, WorksheetSets and Escalations are getters only. Each read goes to the
        /// server and returns an interface that the runtime wraps.
        /// </summary>
        [DispId(13)]
        CostObjects CostObjects
        {
            [DispId(13)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(14)]
        WorksheetSets WorksheetSets
        {
            [DispId(14)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(15)]
        Escalations Escalations
        {
            [DispId(15)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(16)]
        string Id
        {
            [DispId(16)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// ExchangeRateYear sits here in the vtable even though its dispatch ID is 36. Early-bound
        /// calls follow declaration order and late-bound ones follow the ID, so moving or
        /// renumbering it breaks one path or the other.
        /// </summary>
        [DispId(36)]
        System.DateTime ExchangeRateYear
        {
            [DispId(36)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(36)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In()]
            set;
        }

        /// <summary>
        /// Save, Calculate, Open and Close take no arguments and return nothing. Any failure the
        /// server reports as an HRESULT is raised as an exception, so callers must catch it to
        /// recover.
        /// </summary>
        [DispId(17)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Save();

        [DispId(18)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Calculate();

        [DispId(19)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Open();

        [DispId(20)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Close();

        /// <summary>
        /// Both strings travel into the server as BSTRs. The interface neither joins nor checks
        /// fileName and filePath.
        /// </summary>
        [DispId(34)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Export([In()] [MarshalAs(UnmanagedType.BStr)] string fileName, [In()] [MarshalAs(UnmanagedType.BStr)] string filePath);

        /// <summary>
        /// LockState and InUseBy are read-only, and the interface offers no call to take or release
        /// a lock.
        /// </summary>
        [DispId(27)]
        bool LockState
        {
            [DispId(27)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(31)]
        string InUseBy
        {
            [DispId(31)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// LastModified has no DispId and is bound only by its final vtable slot, so a member added
        /// before it would shift that slot.
        /// </summary>
        DateTime LastModified { get; }
    }
}
