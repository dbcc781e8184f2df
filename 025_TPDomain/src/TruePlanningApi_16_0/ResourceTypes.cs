/*
 * Lists the categories a resource can belong to; the integer values are what cross the COM
 * boundary.
 */
namespace TruePlanningApi_16_0 {

    using System;
    using System.Runtime.InteropServices;

    [TypeLibType(((System.Int16)(16)))]
    public enum ResourceTypes {

        Labor = 0,

        Material = 1,

        OtherCost = 2,
    }
}
