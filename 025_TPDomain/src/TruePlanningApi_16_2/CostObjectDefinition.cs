/*
 * Describes a kind of cost object: its names, the input and activity definitions it brings, an
 * icon and a parent flag. CostObject.New takes one of these, and CostObjectDefinitions.ItemByName
 * or ItemByInternalName finds one.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("A3F9BDC1-6DE1-4A72-8756-C669E281E0B8")]
    [ComImportAttribute()]
    public interface CostObjectDefinition
    {
        [DispId(1)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
        [DispId(2)]
        string InternalName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
        [DispId(3)]
        InputDefinitions InputDefinitions { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; }
        [DispId(8)]
        ActivityDefinitions ActivityDefinitions { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(8)] get; }

        /// <summary>
        /// Typed dynamic, so the icon's runtime type is whatever the tool returns, and any member
        /// used on it is bound late.
        /// </summary>
        dynamic SmallIcon { get; }

        bool IsParent { get; }
    }
}
