/*
 * Describes what a metric is through read-only getters: its display name, data type and internal
 * name.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [CompilerGenerated()]
    [Guid("1AB54832-E46B-431E-9DBA-F803D0CA8934")]
    [ComImport()]
    public interface MetricDefinition
    {

        [DispId(1)]
        string Name
        {
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// DataType comes before InternalName here. Because neither has a DispId, both are bound by
        /// vtable slot, so their order must stay as the server lays it out.
        /// </summary>
        DataTypes DataType { get; }

        string InternalName { get; }
    }
}
