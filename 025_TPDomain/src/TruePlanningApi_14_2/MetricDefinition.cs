/*
 * Describes a metric in the COM engine: its display name, internal name and data type. The last
 * two members carry no DispId, so only their declaration order places them in the vtable.
 */
namespace TruePlanningApi_14_2
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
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

        string InternalName { get; }

        DataTypes DataType { get; }
    }
}
