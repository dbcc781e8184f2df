/*
 * Gives each kind of value the API handles, from text and numbers to currencies, rates, sizes and
 * milestone dates, a fixed integer code from 0 to 40 with no gaps.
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
    /// DataTypes interface for TruePlanning API 16.2.0.0
    /// </summary>
    public enum DataTypes
    {

        /// <summary>
        /// Every code is written out, so moving or inserting a member does not shift the others.
        /// Changing a number changes what any stored or passed integer maps to.
        /// </summary>
        Text = 0,

        Long = 1,

        Number = 2,

        Date = 3,

        Weight = 4,

        Volume = 5,

        Percentage = 6,

        Boolean = 7,

        Duration = 8,

        Currency = 9,

        SoftwareSize = 10,

        CurrencyRate = 11,

        TimeWorked = 12,

        Availability = 13,

        Density = 14,

        CurrencyPerUnitWeight = 15,

        Length = 16,

        Lag = 17,

        Area = 18,

        CurrencyPerArea = 19,

        CurrencyPerSoftwareSize = 20,

        HoursPerSoftwareSize = 21,

        DefectsPerSoftwareSize = 22,

        Work = 23,

        Hours = 24,

        Defects = 25,

        FulltimeEquivalent = 26,

        Hourly = 27,

        Weekly = 28,

        Monthly = 29,

        CurrencyPerLength = 30,

        MilestoneInputDate = 31,

        MilestoneOutputDate = 32,

        Year = 33,

        Time = 34,

        Velocity = 35,

        HorsePower = 36,

        SelectionItem = 37,

        Equation = 38,

        CurrencyPerUnitVolume = 39,

        /// <summary>
        /// FireRate has the highest code. Casting an integer above 40 or below 0 to DataTypes gives
        /// a value with no named member instead of an error.
        /// </summary>
        FireRate = 40,
    }
}
