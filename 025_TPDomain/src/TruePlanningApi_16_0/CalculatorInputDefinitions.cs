/*
 * Collection of CalculatorInputDefinition objects. No indexer or Count is declared, so this
 * interface is read only with foreach.
 */
namespace TruePlanningApi_16_0
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("29C40ACC-09DA-453B-B19D-8C265A53A6E3")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface CalculatorInputDefinitions : IEnumerable
    {
        /// <summary>
        /// Elements come back typed as object; cast each one to CalculatorInputDefinition.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
    }
}
