/*
 * Lists the database connections the application knows. A connection is reached by Count and an
 * index, or by a name lookup, and each one comes back as a Connection.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("6209E8E3-3845-40CA-900E-3DE4A66103F3")]
    [ComImportAttribute()]
    public interface Connections : IEnumerable
    {
        [DispId(-531)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(-531)] get; }

        Connection ItemByName(string name);

        Connection this[int index] { get; }
    }
}
