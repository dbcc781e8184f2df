namespace TruePlanningApi_16_0
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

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
