namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [CompilerGenerated()]
    [Guid("ECF48FD0-691D-4161-999C-0186F5030AF5")]
    [ComImport()]
    public interface Metric
    {

        /// <summary>
        /// Arrives as a VARIANT and is boxed as whatever type it holds. Check the runtime type
        /// before casting.
        /// </summary>
        [DispId(4)]
        dynamic Value
        {
            [DispId(4)]
            [return: MarshalAs(UnmanagedType.Struct)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(8)]
        MetricDefinition Definition
        {
            [DispId(8)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        string Id { get; }
        string Name { get; }
        string Unit { get; }
    }
}
