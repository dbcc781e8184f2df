/*
 * Gives the unit used by WorksheetResource.UnitCostUnit: currency per hour (0) or currency per
 * year (1).
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;

    [TypeLibType(((System.Int16)(16)))]
    public enum UnitCostUnits {

        CurrencyPerHour = 0,

        CurrencyPerYear = 1,
    }
}
