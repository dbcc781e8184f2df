/*
 * Carries the cost and rate settings one resource has on a worksheet activity. Most properties can
 * be read and written, and each access is a separate call to the COM server under its own DispId.
 * Name, AvailabilityUnit and ResourceType are read-only. The enum-typed UnitCostUnit and
 * TimeWorkedUnit hold the unit codes that go with UnitCost and TimeWorked, so those numbers only
 * make sense read together with their unit.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Member order fixes the COM vtable slots. Reordering, inserting or removing members shifts
    /// those slots and sends calls to the wrong server method.
    /// </summary>
    [ComImport()]
    [Guid("E31E8A5C-0A61-44BB-ABE2-95C21DD7BD91")]
    [TypeLibType(((short)4160))]
    public interface WorksheetResource {
        
        [DispId(2)]
        string Name {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        [DispId(3)]
        double Multiplier {
            [DispId(3)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(3)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// Travels as a BSTR both ways. No check on its content happens on the .NET side.
        /// </summary>
        [DispId(4)]
        string Distribution {
            [DispId(4)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(4)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// A plain double whose meaning depends on UnitCostUnit: with 0 it reads as currency per
        /// hour, and with 1 as currency per year.
        /// </summary>
        [DispId(5)]
        double UnitCost {
            [DispId(5)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(5)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// Sent as a 32-bit integer. Casting any other number to UnitCostUnits still compiles, and
        /// that number is passed through as it is.
        /// </summary>
        [DispId(6)]
        UnitCostUnits UnitCostUnit {
            [DispId(6)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(6)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// COM carries this as an OLE Automation DATE, a double that counts days and fractions of a
        /// day.
        /// </summary>
        [DispId(7)]
        System.DateTime EconomicBaseYear {
            [DispId(7)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(7)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        [DispId(8)]
        double Overtime {
            [DispId(8)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(8)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        [DispId(9)]
        double Overhead {
            [DispId(9)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(9)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        [DispId(10)]
        double MaterialBurden {
            [DispId(10)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(10)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// Read together with TimeWorkedUnit. With HoursPerWeek (0), a value of 40 means 40 hours
        /// each week; with HoursPerYear (1), the same 40 means 40 hours in a whole year.
        /// </summary>
        [DispId(11)]
        double TimeWorked {
            [DispId(11)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(11)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        [DispId(12)]
        TimeWorkedUnits TimeWorkedUnit {
            [DispId(12)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(12)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        [DispId(13)]
        double GeneralAndAdministrative {
            [DispId(13)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(13)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        [DispId(14)]
        double FeeOrProfit {
            [DispId(14)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(14)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        [DispId(15)]
        double CostOfMoney {
            [DispId(15)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(15)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// Get and set both travel as COM interface pointers, so this value is an object reference,
        /// not a number like the rates around it.
        /// </summary>
        [DispId(16)]
        Escalation Escalation {
            [DispId(16)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(16)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Interface)]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        /// <summary>
        /// Availability can be set, but its unit comes from AvailabilityUnit, a read-only string
        /// supplied by the server.
        /// </summary>
        [DispId(17)]
        double Availability {
            [DispId(17)]
            [TypeLibFunc(((short)64))]
            get;
            [DispId(17)]
            [param: In()]
            [TypeLibFunc(((short)64))]
            set;
        }
        
        [DispId(18)]
        string AvailabilityUnit {
            [DispId(18)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [TypeLibFunc(((short)64))]
            get;
        }
        
        /// <summary>
        /// Read-only here. To tell labor, material and other-cost resources apart, compare it with
        /// the ResourceTypes values 0, 1 and 2.
        /// </summary>
        [DispId(19)]
        ResourceTypes ResourceType {
            [DispId(19)]
            [TypeLibFunc(((short)64))]
            get;
        }
    }
}
