/*
 * Describes the kind of an activity, as Activity.Definition and ActivityDefinitions hand it out.
 * All four members are getters, so nothing here can be changed.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [Guid("6A516587-9844-472A-A84E-54B1E35D58DF")]
    [ComImportAttribute()]
    public interface ActivityDefinition
    {
        /// <summary>
        /// The DispIds here start at 1, while Activity puts Name at 2, so DispIds cannot be copied
        /// from one interface to another.
        /// </summary>
        [DispId(1)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(1)] get; }
        [DispId(2)]
        string InternalName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
        [DispId(3)]
        string Description { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] [DispId(3)] get; }
        /// <summary>
        /// ActivityTypes.ItemById takes this same enum value to reach the matching ActivityType
        /// object.
        /// </summary>
        [DispId(5)]
        ActivityTypeEnum ActivityType { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(5)] get; }
    }
}
