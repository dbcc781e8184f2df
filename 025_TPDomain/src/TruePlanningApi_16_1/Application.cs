namespace TruePlanningApi_16_1
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The application's coclass interface. "new Application()" makes the class named by CoClass,
    /// the application of this version.
    /// </summary>
    [ComImport]
    [Guid("0C1BC4FC-02B6-4BB9-87C0-B1C2124E8FC7")]
    [CoClass(typeof(TruePlanningStandIn.TruePlanning161))]
    public interface Application : IApplication
    {
    }

    /// <summary>
    /// The word list's coclass interface, as Input.UnitList hands it out.
    /// </summary>
    [ComImport]
    [Guid("52094909-8302-4F7B-AB98-3B84D104015E")]
    public interface Words : IWords
    {
    }
}

namespace TruePlanningApi_16_1
{
    using System.Collections;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The choices of a list input, as Input.Selections hands them out.
    /// </summary>
    [ComImport]
    [Guid("AA0B2342-7973-4511-AE4A-87C29C63879B")]
    public interface Selections : IEnumerable
    {
    }

    /// <summary>
    /// One choice of a list input.
    /// </summary>
    [ComImport]
    [Guid("BD171F16-82A1-4093-B477-5EB50E72AB6D")]
    public interface Selection
    {
        string Name { get; }
    }
}

namespace TruePlanningApi_16_1
{
    using System.Collections;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The activity types the application knows, looked up by their ActivityTypeEnum value.
    /// </summary>
    [ComImport]
    [Guid("17924634-09C3-4D4D-B40A-99736B4B8FA3")]
    public interface ActivityTypes : IEnumerable
    {
        ActivityType ItemById(ActivityTypeEnum id);
    }

    [ComImport]
    [Guid("B230E8AC-9CFD-4FC7-B3DF-7AAC52144ACF")]
    public interface ActivityType
    {
        string Name { get; }
        string InternalName { get; }
    }
}
