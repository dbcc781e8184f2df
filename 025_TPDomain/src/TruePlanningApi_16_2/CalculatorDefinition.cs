/*
 * A read-only description of a calculator type. It gives the type's name, the definitions of the
 * inputs it takes, and a flag read from the tool.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("91DD2E9B-B582-487B-AEF9-DD9F25D603BE")]
    [ComImportAttribute()]
    public interface CalculatorDefinition
    {
        [DispId(1)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
        /// <summary>
        /// These are definitions only. The live input values belong to Calculator.CalculatorInputs
        /// on a calculator instance.
        /// </summary>
        [DispId(3)]
        CalculatorInputDefinitions CalculatorInputDefinitions { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; }
        [DispId(7)]
        bool IsHtml { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(7)] get; }
    }
}
