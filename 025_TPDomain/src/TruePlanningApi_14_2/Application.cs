namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The application's coclass interface. "new Application()" makes the class named by CoClass,
    /// the application of this version.
    /// </summary>
    [ComImport]
    [Guid("0C1BC4FC-02B6-4BB9-87C0-B1C2124E8FC7")]
    [CoClass(typeof(TruePlanningStandIn.TruePlanning142))]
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

namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// One database connection of the application, as Connections hands it out and Login takes it.
    /// </summary>
    [ComImport]
    [Guid("A8CF8E87-7BFE-4C9F-8947-17856A7A61F3")]
    public interface Connection
    {
        string Name { get; }

        string DataServer { get; }
        string DataBase { get; }
        string _GetConnectionString();
    }
}

namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// A global input definition of a cost object definition, read like an input definition.
    /// </summary>
    [ComImport]
    [Guid("0696F8DD-A008-4D68-90D0-9BABE14845D8")]
    public interface GlobalDefinition : InputDefinition
    {
    }
}

namespace TruePlanningApi_14_2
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
