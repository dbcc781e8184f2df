/*
 * COM interface for one resource under a worksheet activity, carrying the rates, units, dates and
 * escalation that price that resource. Every property that has both accessors uses one dispatch ID
 * for the getter and the setter, so a write followed by a read of the same property reaches the
 * same COM member. Of the eighteen properties, fifteen are read-write; Name, AvailabilityUnit and
 * ResourceType are read-only.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TruePlanningApi_14_2
{
    [ComImport, Guid("A8321B34-2D85-40D4-A6DC-C98E38D1C916")]
    public interface WorksheetResource
    {
        [DispId(2)]
        string Name
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        [DispId(3)]
        double Multiplier
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
            [param: In]
            set;
        }

        /// <summary>
        /// Distribution is a plain BSTR in both directions rather than an enum, so nothing on the
        /// .NET side checks the value; the string is passed to the COM object as given.
        /// </summary>
        [DispId(4)]
        string Distribution
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(4)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(4)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// UnitCost is a bare double with no unit of its own; the unit lives in UnitCostUnit, so
        /// both must be read together to interpret a figure and both written together to change it.
        /// </summary>
        [DispId(5)]
        double UnitCost
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(5)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(5)]
            [param: In]
            set;
        }

        [DispId(6)]
        UnitCostUnits UnitCostUnit
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(6)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(6)]
            [param: In]
            set;
        }

        /// <summary>
        /// A DateTime crosses COM as an OLE Automation DATE, so the economic base year is carried
        /// as a full date value rather than a year number.
        /// </summary>
        [DispId(7)]
        DateTime EconomicBaseYear
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(7)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(7)]
            [param: In]
            set;
        }

        /// <summary>
        /// Overtime, Overhead and MaterialBurden below are plain doubles with no paired unit
        /// property, so this interface does not state their scale; callers must use the scale the
        /// COM side expects.
        /// </summary>
        [DispId(8)]
        double Overtime
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(8)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(8)]
            [param: In]
            set;
        }

        [DispId(9)]
        double Overhead
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(9)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(9)]
            [param: In]
            set;
        }

        [DispId(10)]
        double MaterialBurden
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(10)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(10)]
            [param: In]
            set;
        }

        /// <summary>
        /// TimeWorked pairs with TimeWorkedUnit in the same way UnitCost pairs with UnitCostUnit:
        /// the number alone is meaningless without its unit.
        /// </summary>
        [DispId(11)]
        double TimeWorked
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(11)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(11)]
            [param: In]
            set;
        }

        [DispId(12)]
        TimeWorkedUnits TimeWorkedUnit
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(12)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(12)]
            [param: In]
            set;
        }

        /// <summary>
        /// GeneralAndAdministrative, FeeOrProfit and CostOfMoney are further unitless doubles read
        /// and written through their own dispatch IDs, 13 to 15.
        /// </summary>
        [DispId(13)]
        double GeneralAndAdministrative
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(13)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(13)]
            [param: In]
            set;
        }

        [DispId(14)]
        double FeeOrProfit
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(14)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(14)]
            [param: In]
            set;
        }

        [DispId(15)]
        double CostOfMoney
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(15)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(15)]
            [param: In]
            set;
        }

        /// <summary>
        /// Escalation is marshalled as a COM interface pointer in both directions, so a value
        /// assigned here must be an object implementing the Escalation interface.
        /// </summary>
        [DispId(16)]
        Escalation Escalation
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(16)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(16)]
            [param: In, MarshalAs(UnmanagedType.Interface)]
            set;
        }

        /// <summary>
        /// Availability can be written, but its unit, AvailabilityUnit, has only a getter, so
        /// callers can change the amount but not the unit through this interface.
        /// </summary>
        [DispId(17)]
        double Availability
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(17)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(17)]
            [param: In]
            set;
        }

        [DispId(18)]
        string AvailabilityUnit
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(18)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        /// <summary>
        /// ResourceType has no setter; the type is fixed by the COM object and can only be read
        /// here.
        /// </summary>
        [DispId(19)]
        ResourceTypes ResourceType
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(19)]
            get;
        }
    }
}
