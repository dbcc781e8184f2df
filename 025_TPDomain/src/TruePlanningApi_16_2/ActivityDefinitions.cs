/*
 * Lists the activity definitions that a cost object definition offers, reached through
 * CostObjectDefinition.ActivityDefinitions. Only an enumerator is declared, with no count, index
 * or name lookup, so finding one definition means walking the list with foreach and casting each
 * item.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("EE9ABCBF-7520-4D81-B518-6BB78A6199D3")]
    [ComImportAttribute()]
    [DefaultMemberAttribute("Item")]
    public interface ActivityDefinitions : IEnumerable
    {
        /// <summary>
        /// Works like Attributes.GetEnumerator, but the items must be cast to ActivityDefinition.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
    }
}
