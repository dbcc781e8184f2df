/*
 * One resource entry under a worksheet activity, holding its multiplier, distribution, unit cost,
 * overtime, overhead, burden, general and administrative, fee, cost of money, escalation and
 * availability settings. Most values are read-write doubles passed as plain COM numbers, while
 * name, availability unit and resource type are read-only.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Runtime.InteropServices;
    
    [ComImport, Guid("CA494FC3-9658-47EA-BD86-CDA4A2DB9D15")]
    public interface WorksheetResource
    {
        // Properties
        [DispId(2)]
        string Name { [DispId(2)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(3)]
        double Multiplier { [DispId(3)] get; [DispId(3)] [param: In] set; }

        [DispId(4)]
        string Distribution
        {
            [DispId(4)] [return: MarshalAs(UnmanagedType.BStr)] get;
            [DispId(4)] [param: In, MarshalAs(UnmanagedType.BStr)] set;
        }

        /// <summary>
        /// UnitCostUnit sets whether this value is per hour or per year.
        /// </summary>
        [DispId(5)]
        double UnitCost { [DispId(5)] get; [DispId(5)] [param: In] set; }

        [DispId(6)]
        UnitCostUnits UnitCostUnit { [DispId(6)] get; [DispId(6)] [param: In] set; }

        [DispId(7)]
        DateTime EconomicBaseYear { [DispId(7)] get; [DispId(7)] [param: In] set; }

        [DispId(8)]
        double Overtime { [DispId(8)] get; [DispId(8)] [param: In] set; }

        [DispId(9)]
        double Overhead { [DispId(9)] get; [DispId(9)] [param: In] set; }

        [DispId(10)]
        double MaterialBurden { [DispId(10)] get; [DispId(10)] [param: In] set; }

        /// <summary>
        /// TimeWorkedUnit sets whether this value is hours per week or hours per year.
        /// </summary>
        [DispId(11)]
        double TimeWorked { [DispId(11)] get; [DispId(11)] [param: In] set; }

        [DispId(12)]
        TimeWorkedUnits TimeWorkedUnit { [DispId(12)] get; [DispId(12)] [param: In] set; }

        [DispId(13)]
        double GeneralAndAdministrative { [DispId(13)] get; [DispId(13)] [param: In] set; }

        [DispId(14)]
        double FeeOrProfit { [DispId(14)] get; [DispId(14)] [param: In] set; }

        [DispId(15)]
        double CostOfMoney { [DispId(15)] get; [DispId(15)] [param: In] set; }

        /// <summary>
        /// Escalation is set as a COM interface pointer, so callers assign an Escalation object,
        /// not a rate.
        /// </summary>
        [DispId(16)]
        Escalation Escalation
        {
            [DispId(16)] [return: MarshalAs(UnmanagedType.Interface)] get;
            [DispId(16)] [param: In, MarshalAs(UnmanagedType.Interface)] set;
        }

        [DispId(17)]
        double Availability { [DispId(17)] get; [DispId(17)] [param: In] set; }

        /// <summary>
        /// This is a read-only string, unlike the enum-typed unit properties above, so its values
        /// are not limited to a fixed set here.
        /// </summary>
        [DispId(18)]
        string AvailabilityUnit { [DispId(18)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(19)]
        ResourceTypes ResourceType { [DispId(19)] get; }
    }
}
