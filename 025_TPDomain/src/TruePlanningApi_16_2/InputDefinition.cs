namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// Read-only description of one input. TypeIdentifier with this Guid lets the type match the
    /// same COM interface declared elsewhere, so the Guid must stay unchanged.
    /// </summary>
    [CompilerGenerated()]
    [Guid("2CC94B29-3A70-440A-82E3-5175E2F14270")]
    [ComImport()]
    public interface InputDefinition
    {

        [DispId(1)]
        string Name
        {
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(2)]
        string InternalName
        {
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(4)]
        string Id
        {
            [DispId(4)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(7)]
        int NumDecimals
        {
            [DispId(7)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(8)]
        DataTypes DataType
        {
            [DispId(8)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// Arrives as a COM VARIANT_BOOL and is converted to bool.
        /// </summary>
        [DispId(9)]
        bool IsTemporal
        {
            [DispId(9)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// The server sends a plain integer. Values other than 0, 1 or 2 still convert but match no
        /// named SpreadTypes member.
        /// </summary>
        [DispId(10)]
        SpreadTypes SpreadType
        {
            [DispId(10)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(17)]
        CalculatorDefinitions CalculatorDefinitions
        {
            [DispId(17)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        bool IsYearly { get; }
        string Description { get; }
        double MinValue { get; }
        double MaxValue { get; }
    }
}
