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
