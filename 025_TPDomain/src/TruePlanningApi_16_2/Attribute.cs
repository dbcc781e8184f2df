namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// With ComImport and the runtime treats this interface as the same type as any
    /// other interface carrying this GUID, so the GUID must match the tool's interface exactly. The
    /// same holds for every interface below. Members are called through slots in declaration order,
    /// so reordering, inserting or removing members shifts later calls onto different slots.
    /// </summary>
    [Guid("25123A3C-C25D-4B3F-AC35-EAD10F7BACB1")]
    [ComImportAttribute()]
    public interface Attribute
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
    }
}
