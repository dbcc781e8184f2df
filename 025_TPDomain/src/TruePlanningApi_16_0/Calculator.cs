/*
 * A calculator object on the tool's side: it exposes its name and its inputs, and runs the tool's
 * Calculate and MapOutputs steps.
 */
namespace TruePlanningApi_16_0
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("E1ED4FDB-2CAE-49BD-AD17-6ED00B6398D0")]
    [ComImportAttribute()]
    public interface Calculator
    {
        [DispId(2)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
        [DispId(10)]
        CalculatorInputs CalculatorInputs { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(10)] get; }
        /// <summary>
        /// Calculate and MapOutputs return nothing, so no result comes back from these calls; a
        /// failing HRESULT surfaces as an exception.
        /// </summary>
        [DispId(18)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Calculate();
        [DispId(19)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void MapOutputs();
    }
}
