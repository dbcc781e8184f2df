/*
 * Names three ways a value can be spread (cumulative, rate or total), passed to COM as the
 * integers 0 to 2.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;

    [TypeLibType(((System.Int16)(16)))]
    public enum SpreadTypes {

        Cumulative = 0,

        Rate = 1,

        Total = 2,
    }
}
