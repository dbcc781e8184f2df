/*
 * Holds the calculator definitions. Callers reach them through Count together with the default
 * indexer, or through foreach, and each access is a separate call into the tool.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("4C993154-B1E9-4496-B6CD-60FF11CBCB36")]
    [ComImportAttribute()]
    public interface CalculatorDefinitions : IEnumerable
    {
        /// <summary>
        /// Count sits at DispId 1 here, not at the standard -531 that Connections and calculators
        /// use. A late-bound caller therefore cannot read both collections with the same DispId.
        /// </summary>
        [DispId(1)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
        /// <summary>
        /// DispId 0 is the default value member, so this indexer is the collection's default
        /// property on the tool's side.
        /// </summary>
        [DispId(0)]
        CalculatorDefinition this[[In]int Index] { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(0)] get; }
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
    }
}
