/*
 * Describes one input that a calculator definition declares, as
 * CalculatorDefinition.CalculatorInputDefinitions lists it. Only its name is exposed.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("3757E49B-94BF-44B3-B93E-B7B8FDD74951")]
    [ComImportAttribute()]
    public interface CalculatorInputDefinition
    {
        [DispId(1)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
    }
}
