/*
 * Gives the unit used by WorksheetResource.TimeWorkedUnit: hours per week (0) or per year (1).
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;

    [TypeLibType(((System.Int16)(16)))]
    public enum TimeWorkedUnits {

        HoursPerWeek = 0,

        HoursPerYear = 1,
    }
}
