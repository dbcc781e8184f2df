/*
 * Declares the COM view of one activity in a worksheet: a read-only name, a writable multiplier
 * and the WorksheetResources beneath it. It is the middle link between a cost object and its
 * resource lines.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [ComImport, Guid("034A9D8E-3973-4A96-8797-3CA34BB31B0C")]
    public interface WorksheetActivity
    {
        [DispId(2)]
        string Name
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        /// <summary>
        /// Multiplier is a plain double, read and written directly through DispId 3. Nothing on the
        /// managed side checks its range.
        /// </summary>
        [DispId(3)]
        double Multiplier
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
            [param: In]
            set;
        }

        [DispId(4)]
        WorksheetResources WorksheetResources
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(4)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
    }
}
