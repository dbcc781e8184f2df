/*
 * Declares the COM view of one project activity in the TruePlanningApi_16_2 namespace. Its
 * accessors are written on single lines, but each still binds by DispId through an InternalCall,
 * like the interfaces in TruePlanningApi_16_1. Planned dates can be written, while the calculated
 * dates and the cost are only read back.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("D08F7C52-2A89-485C-AAA4-BD35FD5ABBC0")]
    [ComImportAttribute()]
    public interface Activity
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)][param: MarshalAs(UnmanagedType.BStr)][param: In] set; }
        [DispId(3)]
        string Id { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; }
        /// <summary>
        /// StartDate and EndDate are the settable dates. CalculatedStartDate and CalculatedEndDate
        /// have only getters, so the dates the server reports can differ from the ones written
        /// here.
        /// </summary>
        [DispId(9)]
        DateTime StartDate { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(9)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(9)][param: In] set; }
        [DispId(10)]
        DateTime EndDate { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(10)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(10)][param: In] set; }
        [DispId(11)]
        DateTime CalculatedStartDate { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(11)] get; }
        [DispId(12)]
        DateTime CalculatedEndDate { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(12)] get; }
        /// <summary>
        /// Currency marshalling limits the value to four decimal places, as on
        /// Resource.EstimatedCost.
        /// </summary>
        [DispId(14)]
        decimal EstimatedCost { [return: MarshalAs(UnmanagedType.Currency)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(14)] get; }
        [DispId(16)]
        Resources Resources { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(16)] get; }
        [DispId(17)]
        ActivityDefinition Definition { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(17)] get; }

        double LaborRequirement { get; }
    }
}
